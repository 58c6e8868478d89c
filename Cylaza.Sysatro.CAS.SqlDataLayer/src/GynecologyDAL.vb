' Stores and reads gynecology consultation data in an Oracle database through OleDb. It also
' supplies the lookups the gynecology screens need: blood groups, marital status and earlier
' visits. Create and Update each write up to three tables inside one transaction: the gynecology
' row, the matching OPPATIENTCONSULT row and, for the CAH page, the patient's marital status. They
' commit only if every statement succeeds, and otherwise roll back and return False. Every method
' opens and disposes its own connection. Each one first reloads the shared table prefix and then
' binds values positionally through AddText. On error, the reader methods log through AppSettings
' and return Nothing.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core

Public Class GynecologyDAL

    ''' <summary>
    ''' Table prefix read from AppSettings.GetClinicalUser at the start of every method. It is
    ''' joined to the table name with no separator, so the value returned must already form the
    ''' start of a valid qualified name.
    ''' </summary>
    Private sClinicalUser As String = ""

    ''' <summary>
    ''' OleDb ignores parameter names and binds "?" markers strictly in the order parameters are
    ''' added. Each AddText call must therefore follow the order of the markers in the SQL text.
    ''' Every value is sent as text, and Convert.ToString turns Nothing into an empty string.
    ''' </summary>
    Private Shared Sub AddText(ByVal cmd As OleDbCommand, ByVal value As Object)
        cmd.Parameters.AddWithValue("?", Convert.ToString(value))
    End Sub

    ''' <summary>
    ''' Returns True only after commit. Any exception rolls the transaction back, logs the error and
    ''' returns False. The page argument selects the column set: "CAH" (obstetric and gynecologic
    ''' history) or "HAF" (family, social and ultrasound history). It must be one of these two, or
    ''' the INSERT text is left incomplete and the statement fails.
    ''' </summary>
    Public Function Create(ByVal _gynecDto As GynecologyDto, ByVal _OpConsultDto As Cylaza.Sysatro.CAS.Core.OpConsultDto, ByVal page As String) As Boolean
        Dim Appset As New AppSettings
        Dim trans As OleDbTransaction
        Dim objcamssqls As OleDbCommand
        Dim _OpConsultDAL As New OpConsultDAL
        Dim tempOpConsultdto As New OpConsultDto
        Dim oSqlConnection As New OleDbConnection
        objcamssqls = New OleDbCommand
        Dim dt As New DataTable
        Dim strSql As String = ""
        Dim Savepoint As Integer = 0
        Try
            ' Looks up the consultation before the connection opens, so this read runs outside the
            ' transaction opened below.
            sClinicalUser = Appset.GetClinicalUser()
            'for opnkey
            tempOpConsultdto = _OpConsultDAL.GetOpConsultation(_OpConsultDto.VisitSlNo, _OpConsultDto.PatientNo, _OpConsultDto.DoctorCode, "N")
            oSqlConnection.ConnectionString = Appset.GetConnectionString()
            oSqlConnection.Open()
            objcamssqls.Connection = oSqlConnection
            ' Every write after this point, including OpConsultDAL.Save, uses this one
            ' transaction, so a later failure also undoes a newly created consultation row.
            trans = oSqlConnection.BeginTransaction()
            objcamssqls.Transaction = trans
            '1. to save OPPATIENTCONSULT...
            If tempOpConsultdto.OpnKey = 0 Then
                _OpConsultDto = _OpConsultDAL.Save(_OpConsultDto, oSqlConnection, trans, "")
            Else
                _OpConsultDto = tempOpConsultdto
            End If
            ' Throwing here sends control to the Catch block, which rolls back instead of
            ' inserting a gynecology row with no key.
            If _OpConsultDto.OpnKey = 0 Then Throw New Exception("Failed to Save OpConsultation.")
            '2. to save Gynec details in GYNICCONSULT
            With _gynecDto
                ' The first nine columns are shared by both pages. The CAH branch adds 12 more,
                ' for 21 in total, and the HAF branch adds 10, for 19. The VALUES list built below
                ' must contain exactly as many entries in the same order.
                strSql = strSql & "INSERT INTO " & sClinicalUser & "GYNICCONSULT (OPN_KEY, VSC_SLNO, PT_NO, DO_CODE, VSD_DATE,US_CODE, ENT_DATE, ED_DATE,GYC_MHCODE,"
                If page = "CAH" Then
                    strSql = strSql & "G_VALUE,A_VALUE,P_VALUE,ALIVE,OBST_OTHERS,MS_CODE,MENSUS,LMP,CONTACEPTION,PGH_OTHERS,GYC_FINDINGS,GYC_MEDICINES) "
                ElseIf page = "HAF" Then
                    strSql = strSql & "DM,HT,MALIGNANCY,FH_OTHERS,BLOOD_DISORDER,BLOOD_GROUP,RH,SMOKING,SH_OTHERS,US_FINDINGS)"
                End If

                ' Fills the first five values. VSD_DATE is sent as text and converted by to_date
                ' with a day/month/year mask.
                strSql = strSql & " VALUES(?,?,?,?,to_date(?,'dd/mm/yyyy'),"
                AddText(objcamssqls, CStr(_OpConsultDto.OpnKey))
                AddText(objcamssqls, .VisitSlno)
                AddText(objcamssqls, .PtNo)
                AddText(objcamssqls, .DoCode)
                ' The invariant culture and the "dd/MM/yyyy" pattern give a two-digit day,
                ' two-digit month and four-digit year, matching the 'dd/mm/yyyy' mask regardless
                ' of the server's regional settings.
                AddText(objcamssqls, .VSD_DATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                ' Values six to nine: the user code, two database-clock timestamps for ENT_DATE
                ' and ED_DATE, and the hospital code. The user and hospital codes come from the
                ' ASP.NET session, so this method needs an active HTTP request with a session.
                strSql = strSql & " ?,sysdate,sysdate,?,"
                AddText(objcamssqls, System.Web.HttpContext.Current.Session("USERCODE"))
                AddText(objcamssqls, System.Web.HttpContext.Current.Session("hoCode"))
                If page = "CAH" Then
                    strSql = strSql & "?,?,?,?,?,?,?, "
                    AddText(objcamssqls, .G_VALUE)
                    AddText(objcamssqls, .A_VALUE)
                    AddText(objcamssqls, .P_VALUE)
                    AddText(objcamssqls, .ALIVE)
                    AddText(objcamssqls, Trim(.OBST_OTHERS))
                    AddText(objcamssqls, .MS_CODE)
                    AddText(objcamssqls, Trim(.MENSUS))
                    ' An LMP of Date.MinValue means no date was entered. The literal NULL is
                    ' written, and no parameter is added on the next line, which keeps the
                    ' remaining markers aligned with their values.
                    strSql = strSql & " " & IIf(.LMP = Date.MinValue, "NULL", "to_date(?,'dd/mm/yyyy')") & ",?,?,"
                    If .LMP <> Date.MinValue Then AddText(objcamssqls, .LMP.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                    AddText(objcamssqls, Trim(.CONTACEPTION))
                    AddText(objcamssqls, Trim(.PGH_OTHERS))
                    strSql = strSql & " ?,?)"
                    AddText(objcamssqls, Trim(.FINDINGS))
                    AddText(objcamssqls, Trim(.MEDICINE))
                ElseIf page = "HAF" Then
                    strSql = strSql & "?,?,?,?,?,?,"
                    AddText(objcamssqls, Trim(.DM))
                    AddText(objcamssqls, Trim(.HT))
                    AddText(objcamssqls, Trim(.MALIGNANCY))
                    AddText(objcamssqls, Trim(.FH_OTHERS))
                    AddText(objcamssqls, Trim(.BLOOD_DISORDER))
                    AddText(objcamssqls, .BLOOD_GROUP)
                    strSql = strSql & "?,?,?,?)"
                    AddText(objcamssqls, .RH)
                    AddText(objcamssqls, Trim(.SMOKING))
                    AddText(objcamssqls, Trim(.SH_OTHERS))
                    AddText(objcamssqls, Trim(.US_FINDINGS))
                End If
                ' The command is reused for the next statements, so its parameters are cleared
                ' after each execution to start the next positional list from empty.
                objcamssqls.CommandText = strSql
                objcamssqls.ExecuteNonQuery()
                objcamssqls.Parameters.Clear()

                'update patientconsult
                strSql = "  Update " & sClinicalUser & "OPPATIENTCONSULT Set "
                If page = "CAH" Then
                    strSql = strSql & "OPC_COMPLAINT=?,OPC_OUTSIDEINV=?,"
                    AddText(objcamssqls, Trim(.OPC_COMPLAINT))
                    AddText(objcamssqls, Trim(.OPC_OUTSIDEINV))
                    strSql = strSql & " SPECIAL_COMMENTS=?,CURRMEDI=?"
                    AddText(objcamssqls, Trim(.SPECIAL_COMMENTS))
                    AddText(objcamssqls, Trim(.CURRMEDI))
                ElseIf page = "HAF" Then
                    strSql = strSql & " LOCALEXAM=?,PLAN_TREATMENT=?,OTHER_REPORTS=?"
                    AddText(objcamssqls, Trim(.LOCALEXAM))
                    AddText(objcamssqls, Trim(.PLAN_TREATMENT))
                    AddText(objcamssqls, Trim(.OTHER_REPORTS))
                End If

                strSql = strSql & "  where opn_key=?"
                AddText(objcamssqls, CStr(_OpConsultDto.OpnKey))
                objcamssqls.CommandText = strSql
                objcamssqls.ExecuteNonQuery()
                objcamssqls.Parameters.Clear()
                ' Only the CAH page collects marital status, so only it copies MS_CODE onto the
                ' patient record. This table name carries no prefix.
                If page = "CAH" Then
                    'update patient
                    strSql = "Update patient set MS_code=? where PT_no=?"
                    AddText(objcamssqls, .MS_CODE)
                    AddText(objcamssqls, .PtNo)
                    objcamssqls.CommandText = strSql
                    objcamssqls.ExecuteNonQuery()
                End If
            End With
            ' The connection is closed only on success. Finally disposes the command and
            ' connection on every path.
            trans.Commit()
            oSqlConnection.Close()
            Return True
        Catch ex As Exception
            ' trans stays Nothing if the failure happened before BeginTransaction, for example
            ' during the lookup or while opening the connection, so there is nothing to roll back.
            If trans IsNot Nothing Then trans.Rollback()
            Dim strErrMsg As String
            strErrMsg = "Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
            Appset.SaveTextToFile(strErrMsg, ex, "", "")
            Return False
        Finally
            objcamssqls.Dispose()
            oSqlConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Overwrites an existing gynecology row and its consultation fields in one transaction. It
    ''' uses the same "CAH"/"HAF" column sets as Create. Unlike Create, it does not look up or
    ''' create a consultation: _OpConsultDto.OpnKey must already hold the key of the row being
    ''' edited.
    ''' </summary>
    Public Function Update(ByVal _gynecDto As GynecologyDto, ByVal _OpConsultDto As Cylaza.Sysatro.CAS.Core.OpConsultDto, ByVal page As String) As Boolean
        Dim Appset As New AppSettings
        Dim trans As OleDbTransaction
        Dim objcamssqls As OleDbCommand
        Dim _OpConsultDAL As New OpConsultDAL
        Dim tempOpConsultdto As New OpConsultDto
        Dim oSqlConnection As New OleDbConnection
        objcamssqls = New OleDbCommand
        Dim dt As New DataTable
        Dim strSql As String = ""
        Dim Savepoint As Integer = 0
        Try
            oSqlConnection.ConnectionString = Appset.GetConnectionString()
            oSqlConnection.Open()
            sClinicalUser = Appset.GetClinicalUser()
            trans = oSqlConnection.BeginTransaction()
            objcamssqls.Transaction = trans
            objcamssqls.Connection = oSqlConnection
            '1. to save Gynec details in GYNICCONSULT 
            With _gynecDto
                ' ED_DATE is reset to the database clock on every update. ENT_DATE and US_CODE are
                ' left as first written.
                strSql = strSql & "UPDATE " & sClinicalUser & "GYNICCONSULT SET  ED_DATE = sysdate,"
                If page = "CAH" Then
                    strSql = strSql & "G_VALUE=?,A_VALUE=?,P_VALUE=?,ALIVE=?,OBST_OTHERS=?, "
                    AddText(objcamssqls, .G_VALUE)
                    AddText(objcamssqls, .A_VALUE)
                    AddText(objcamssqls, .P_VALUE)
                    AddText(objcamssqls, Trim(.ALIVE))
                    AddText(objcamssqls, Trim(.OBST_OTHERS))
                    ' As in Create, a Date.MinValue LMP becomes a literal NULL with no matching
                    ' parameter. The MS_CODE and MENSUS values are added before the LMP value
                    ' because their markers come first in the text.
                    strSql = strSql & "MS_CODE=?,MENSUS=?,LMP = " & IIf(.LMP = Date.MinValue, "NULL", "to_date(?,'dd/mm/yyyy')") & ","
                    AddText(objcamssqls, .MS_CODE)
                    AddText(objcamssqls, Trim(.MENSUS))
                    If .LMP <> Date.MinValue Then AddText(objcamssqls, .LMP.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                    strSql = strSql & "CONTACEPTION=?,PGH_OTHERS = ?,  "
                    AddText(objcamssqls, Trim(.CONTACEPTION))
                    AddText(objcamssqls, Trim(.PGH_OTHERS))
                    strSql = strSql & " GYC_FINDINGS=?,GYC_MEDICINES=?"
                    AddText(objcamssqls, Trim(.FINDINGS))
                    AddText(objcamssqls, Trim(.MEDICINE))

                ElseIf page = "HAF" Then
                    strSql = strSql & "DM=?,HT =?,MALIGNANCY=?,FH_OTHERS=?,BLOOD_DISORDER=?,"
                    AddText(objcamssqls, Trim(.DM))
                    AddText(objcamssqls, Trim(.HT))
                    AddText(objcamssqls, Trim(.MALIGNANCY))
                    AddText(objcamssqls, Trim(.FH_OTHERS))
                    AddText(objcamssqls, Trim(.BLOOD_DISORDER))
                    strSql = strSql & "BLOOD_GROUP=?,RH=?,SMOKING=?,SH_OTHERS=?,US_FINDINGS=?"
                    AddText(objcamssqls, .BLOOD_GROUP)
                    AddText(objcamssqls, .RH)
                    AddText(objcamssqls, Trim(.SMOKING))
                    AddText(objcamssqls, Trim(.SH_OTHERS))
                    AddText(objcamssqls, Trim(.US_FINDINGS))
                End If
                ' The row is matched on key, visit, patient, doctor and the session's hospital
                ' code. The affected-row count is not checked, so a WHERE that matches no row
                ' still leads to commit and True.
                strSql = strSql & "  WHERE   OPN_KEY=? and VSC_SLNO =? and "
                AddText(objcamssqls, CStr(_OpConsultDto.OpnKey))
                AddText(objcamssqls, .VisitSlno)
                strSql = strSql & "  PT_NO =? and DO_CODE =? and  GYC_MHCODE=?"
                AddText(objcamssqls, .PtNo)
                AddText(objcamssqls, .DoCode)
                AddText(objcamssqls, System.Web.HttpContext.Current.Session("hoCode"))
                objcamssqls.CommandText = strSql
                objcamssqls.ExecuteNonQuery()
                objcamssqls.Parameters.Clear()

                'update patientconsult
                strSql = "  Update " & sClinicalUser & "OPPATIENTCONSULT Set "
                If page = "CAH" Then
                    strSql = strSql & "OPC_COMPLAINT=?,OPC_OUTSIDEINV=?,"
                    AddText(objcamssqls, Trim(.OPC_COMPLAINT))
                    AddText(objcamssqls, Trim(.OPC_OUTSIDEINV))
                    strSql = strSql & " SPECIAL_COMMENTS=?,CURRMEDI=?"
                    AddText(objcamssqls, Trim(.SPECIAL_COMMENTS))
                    AddText(objcamssqls, Trim(.CURRMEDI))
                ElseIf page = "HAF" Then
                    strSql = strSql & " LOCALEXAM=?,PLAN_TREATMENT=?,OTHER_REPORTS=?"
                    AddText(objcamssqls, Trim(.LOCALEXAM))
                    AddText(objcamssqls, Trim(.PLAN_TREATMENT))
                    AddText(objcamssqls, Trim(.OTHER_REPORTS))
                End If

                strSql = strSql & "  where opn_key=?"
                AddText(objcamssqls, CStr(_OpConsultDto.OpnKey))
                objcamssqls.CommandText = strSql
                objcamssqls.ExecuteNonQuery()
            End With
            trans.Commit()
            oSqlConnection.Close()
            Return True
        Catch ex As Exception
            If trans IsNot Nothing Then trans.Rollback()
            Dim strErrMsg As String
            strErrMsg = "Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
            Appset.SaveTextToFile(strErrMsg, ex, "", "")
            Return False
        Finally
            objcamssqls.Dispose()
            oSqlConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Loads the gynecology row for one consultation together with its OPPATIENTCONSULT columns.
    ''' All four identifiers plus the session hospital code must match. Returns an empty table when
    ''' nothing matches and Nothing on error.
    ''' </summary>
    Public Function GetGynacData(ByVal ptno As String, ByVal visitno As String, ByVal opnkey As String, ByVal docode As String) As DataTable
        Dim oGCSelCmd As New OleDbCommand
        Dim oSqlConnection As New OleDbConnection
        Dim Appset As New AppSettings
        Dim strSql As String = ""
        Dim dt As New DataTable
        Try
            oSqlConnection.ConnectionString = Appset.GetConnectionString()
            oSqlConnection.Open()
            sClinicalUser = Appset.GetClinicalUser()
            oGCSelCmd.Connection = oSqlConnection
            strSql = " SELECT * "
            strSql = strSql & " FROM "
            strSql = strSql & "   " & sClinicalUser & "GYNICCONSULT," & sClinicalUser & "OPPATIENTCONSULT "
            strSql = strSql & " WHERE "
            ' Oracle (+) marks OPPATIENTCONSULT as the optional side of an outer join, so a
            ' gynecology row is still returned when no consultation row has the same key and
            ' patient.
            strSql = strSql & "  GYNICCONSULT.OPN_KEY= OPPATIENTCONSULT.OPN_KEY(+) "
            strSql = strSql & "  and GYNICCONSULT.PT_NO = OPPATIENTCONSULT.PT_NO(+) and GYNICCONSULT.OPN_KEY =?"
            ' The parameter order here (key, patient, doctor, visit, hospital) follows the order
            ' of the markers in the assembled text, not the order of the method's arguments.
            AddText(oGCSelCmd, opnkey)
            strSql = strSql & "  and GYNICCONSULT.PT_NO=? and GYNICCONSULT.DO_CODE=? and GYNICCONSULT.VSC_SLNO=? "
            AddText(oGCSelCmd, ptno)
            AddText(oGCSelCmd, docode)
            AddText(oGCSelCmd, visitno)
            strSql = strSql & "  and GYNICCONSULT.GYC_MHCODE=?"
            ' The session is read while the query is being built, so the result is limited to the
            ' hospital of the current request.
            AddText(oGCSelCmd, System.Web.HttpContext.Current.Session("HoCode"))
            oGCSelCmd.CommandText = strSql
            Using odr As OleDb.OleDbDataReader = oGCSelCmd.ExecuteReader
                dt.Load(odr)
            End Using
            Return dt
        Catch ex As Exception
            Dim strErrMsg As String
            strErrMsg = "Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
            Appset.SaveTextToFile(strErrMsg, ex, "", "")
            Return Nothing
        Finally
            oGCSelCmd.Dispose()
            oSqlConnection.Dispose()

        End Try
    End Function
    ''' <summary>
    ''' Returns one patient's gynecology records for one doctor at the session's hospital, oldest
    ''' visit first. When both dates are given, the results are limited to that inclusive day range.
    ''' </summary>
    Public Function GetGynacDataByDate(ByVal ptno As String, ByVal fromdate As Date, ByVal todate As Date, ByVal docode As String) As DataTable
        Dim oGCSelCmd As New OleDbCommand
        Dim oSqlConnection As New OleDbConnection
        Dim Appset As New AppSettings
        Dim strSql As String = ""
        Dim dt As New DataTable
        Try
            oSqlConnection.ConnectionString = Appset.GetConnectionString()
            oSqlConnection.Open()
            sClinicalUser = Appset.GetClinicalUser()
            oGCSelCmd.Connection = oSqlConnection
            strSql = " SELECT * "
            strSql = strSql & " FROM "
            strSql = strSql & "   " & sClinicalUser & "GYNICCONSULT," & sClinicalUser & "OPPATIENTCONSULT "
            strSql = strSql & " WHERE "
            strSql = strSql & "  GYNICCONSULT.OPN_KEY= OPPATIENTCONSULT.OPN_KEY(+) "
            strSql = strSql & "  and GYNICCONSULT.PT_NO = OPPATIENTCONSULT.PT_NO(+) "

            strSql = strSql & "  and GYNICCONSULT.PT_NO=? and GYNICCONSULT.DO_CODE=? "
            AddText(oGCSelCmd, ptno)
            AddText(oGCSelCmd, docode)
            ' The date filter applies only when both bounds are set. If either one is
            ' Date.MinValue, all dates are returned.
            If fromdate <> Date.MinValue And todate <> Date.MinValue Then
                ' The dates are written into the SQL as literals rather than "?" markers, so they
                ' add no parameters. The bound values stay patient, doctor, hospital. The 00:00:00
                ' and 23:59:59 times widen the range to cover whole days at both ends.
                strSql = strSql & "  and GYNICCONSULT.VSD_DATE BETWEEN to_date('" & fromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strSql = strSql & "  AND to_date('" & todate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')  "
            End If
            strSql = strSql & "  and GYNICCONSULT.GYC_MHCODE=? order by GYNICCONSULT.VSD_DATE"
            AddText(oGCSelCmd, System.Web.HttpContext.Current.Session("HoCode"))
            oGCSelCmd.CommandText = strSql
            Using odr As OleDb.OleDbDataReader = oGCSelCmd.ExecuteReader
                dt.Load(odr)
            End Using
            Return dt
        Catch ex As Exception
            Dim strErrMsg As String
            strErrMsg = "Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
            Appset.SaveTextToFile(strErrMsg, ex, "", "")
            Return Nothing
        Finally
            oGCSelCmd.Dispose()
            oSqlConnection.Dispose()

        End Try
    End Function


#Region "To get the bloodgroup and marritalstatus and previousdata"
    ''' <summary>
    ''' this method is used to get the bloodgroup.... 
    ''' </summary>
    Public Function GetBloodgroup() As DataTable

        Dim oGCSelCmd As New OleDbCommand
        Dim oSqlConnection As New OleDbConnection
        Dim Appset As New AppSettings
        Dim strSql As String = ""
        Dim dt As New DataTable
        Try
            oSqlConnection.ConnectionString = Appset.GetConnectionString()
            oSqlConnection.Open()
            sClinicalUser = Appset.GetClinicalUser()
            oGCSelCmd.Connection = oSqlConnection
            strSql = " select distinct bgc_name from bloodgroup "
            oGCSelCmd.CommandText = strSql
            Using odr As OleDb.OleDbDataReader = oGCSelCmd.ExecuteReader
                dt.Load(odr)
            End Using
            Return dt
        Catch ex As Exception
            Dim strErrMsg As String
            strErrMsg = "Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
            Appset.SaveTextToFile(strErrMsg, ex, "", "")
            Return Nothing
        Finally
            oGCSelCmd.Dispose()
            oSqlConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the description of an active marital-status code. ExecuteScalar reads the first
    ''' column of the first row, so a code with no active row gives Nothing, and so does any error.
    ''' </summary>
    Public Function GetMarritalstatus(ByVal MSCODE As String) As String

        Dim oGCSelCmd As New OleDbCommand
        Dim oSqlConnection As New OleDbConnection
        Dim Appset As New AppSettings
        Dim strSql As String = ""
        Dim dt As New DataTable
        Dim ms As String = ""
        Try
            oSqlConnection.ConnectionString = Appset.GetConnectionString()
            oSqlConnection.Open()
            sClinicalUser = Appset.GetClinicalUser()
            oGCSelCmd.Connection = oSqlConnection
            strSql = " select MSC_DESC from MSTATUS where MS_CODE=? and MSC_STATUS='Y' "
            AddText(oGCSelCmd, MSCODE)
            oGCSelCmd.CommandText = strSql
            ms = oGCSelCmd.ExecuteScalar
            Return ms
        Catch ex As Exception
            Dim strErrMsg As String
            strErrMsg = "Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
            Appset.SaveTextToFile(strErrMsg, ex, "", "")
            Return Nothing
        Finally
            oGCSelCmd.Dispose()
            oSqlConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the patient's marital status description and code as a table. The MSC_STATUS test in
    ''' the WHERE clause carries no (+), so it is applied after the join: a patient whose code has
    ''' no active status row yields an empty table.
    ''' </summary>
    Public Function DefaultMarritalstatusByptno(ByVal Ptno As String) As DataTable
        Dim oGCSelCmd As New OleDbCommand
        Dim oSqlConnection As New OleDbConnection
        Dim Appset As New AppSettings
        Dim strSql As String = ""
        Dim dt As New DataTable
        Dim ms As String = ""
        Try
            oSqlConnection.ConnectionString = Appset.GetConnectionString()
            oSqlConnection.Open()
            sClinicalUser = Appset.GetClinicalUser()
            oGCSelCmd.Connection = oSqlConnection
            strSql = " select MSC_DESC,MSTATUS.MS_CODE from MSTATUS,Patient where patient.MS_CODE=mstatus.MS_CODE(+) and patient.PT_NO =? and MSC_STATUS='Y' "
            AddText(oGCSelCmd, Ptno)
            oGCSelCmd.CommandText = strSql
            Using odr As OleDb.OleDbDataReader = oGCSelCmd.ExecuteReader
                dt.Load(odr)
            End Using
            Return dt
        Catch ex As Exception
            Dim strErrMsg As String
            strErrMsg = "Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
            Appset.SaveTextToFile(strErrMsg, ex, "", "")
            Return Nothing
        Finally
            oGCSelCmd.Dispose()
            oSqlConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists the dates on which the patient has gynecology records, newest first, across all
    ''' hospitals, each with the doctor, the doctor's salutation and the hospital name.
    ''' </summary>
    Public Function GetPreviousVisitdates(ByVal Ptno As String) As DataTable

        Dim oGCSelCmd As New OleDbCommand
        Dim oSqlConnection As New OleDbConnection
        Dim Appset As New AppSettings
        Dim strSql As String = ""
        Dim dt As New DataTable
        Dim ms As String = ""
        Try
            oSqlConnection.ConnectionString = Appset.GetConnectionString()
            oSqlConnection.Open()
            sClinicalUser = Appset.GetClinicalUser()
            oGCSelCmd.Connection = oSqlConnection
            ' TRUNC drops the time of day and DISTINCT collapses rows that are identical after
            ' that. Several records from the same visit, doctor and hospital therefore appear
            ' once.
            strSql = "SELECT DISTINCT TRUNC(VISITMAST.VSD_DATE) visitDate, "
            strSql = strSql & "  VISITMAST.VSC_SLNO AS Slno, "
            strSql = strSql & "  GYN.DO_CODE, "
            ' Doctors without a salutation row still appear, because of the outer join below, and
            ' get "Dr" as their alias.
            strSql = strSql & "  NVL(S.SAC_ALIAS,'Dr') AS SalutAlias, "
            strSql = strSql & "  D.DOC_NAME,GYN.OPN_KEY, "
            strSql = strSql & " GYN.GYC_MHCODE, "
            strSql = strSql & "  MH.MHC_DESC "
            strSql = strSql & "FROM " & sClinicalUser & "GYNICCONSULT GYN, "
            strSql = strSql & "  VISITMAST, "
            strSql = strSql & "  DOCTOR D, "
            strSql = strSql & "  MULTIHOSPITAL MH, "
            strSql = strSql & "  salutation S "
            strSql = strSql & "WHERE GYN.pt_no         = ? "
            AddText(oGCSelCmd, Ptno)
            strSql = strSql & "AND VISITMAST.VSC_SLNO = GYN.VSC_SLNO "
            strSql = strSql & "AND GYN.Do_code         =D.DO_CODE "
            strSql = strSql & "AND GYN.GYC_MHCODE      =MH.MH_CODE "
            strSql = strSql & "AND D.SA_CODE          =S.SA_CODE(+) "
            strSql = strSql & "ORDER BY visitDate DESC"
            oGCSelCmd.CommandText = strSql
            Using odr As OleDb.OleDbDataReader = oGCSelCmd.ExecuteReader
                dt.Load(odr)
            End Using
            Return dt
        Catch ex As Exception
            Dim strErrMsg As String
            strErrMsg = "Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
            Appset.SaveTextToFile(strErrMsg, ex, "", "")
            Return Nothing
        Finally
            oGCSelCmd.Dispose()
            oSqlConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the patient's gynecology records for one doctor that carry the latest VSD_DATE, with
    ''' no hospital filter. It is used to prefill a new consultation. If several records share that
    ''' date, all of them are returned. If none exist, the table is empty.
    ''' </summary>
    Public Function GetPrevDetails(ByVal Ptno As String, ByVal docode As String) As DataTable

        Dim oGCSelCmd As New OleDbCommand
        Dim oSqlConnection As New OleDbConnection
        Dim Appset As New AppSettings
        Dim strSql As String = ""
        Dim dt As New DataTable
        Dim ms As String = ""
        Try
            oSqlConnection.ConnectionString = Appset.GetConnectionString()
            oSqlConnection.Open()
            sClinicalUser = Appset.GetClinicalUser()
            oGCSelCmd.Connection = oSqlConnection
            strSql = " select * from " & sClinicalUser & "GYNICCONSULT where pt_no=? and do_code=? and vsd_date=(select max(vsd_date) from " & sClinicalUser & "GYNICCONSULT where pt_no=? and do_code=?)"
            ' The patient and doctor are bound twice because positional markers cannot be reused:
            ' the first pair feeds the outer WHERE and the second pair feeds the MAX subquery.
            AddText(oGCSelCmd, Ptno)
            AddText(oGCSelCmd, docode)
            AddText(oGCSelCmd, Ptno)
            AddText(oGCSelCmd, docode)
            oGCSelCmd.CommandText = strSql
            Using odr As OleDb.OleDbDataReader = oGCSelCmd.ExecuteReader
                dt.Load(odr)
            End Using
            Return dt
        Catch ex As Exception
            Dim strErrMsg As String
            strErrMsg = "Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
            Appset.SaveTextToFile(strErrMsg, ex, "", "")
            Return Nothing
        Finally
            oGCSelCmd.Dispose()
            oSqlConnection.Dispose()
        End Try
    End Function
#End Region
End Class
