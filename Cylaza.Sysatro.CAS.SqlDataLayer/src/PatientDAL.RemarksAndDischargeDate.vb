' Reads and writes patient data through OleDb: the block message, the photo file name, doctor-wise
' remarks or a patient alert, the approximate discharge date in IPPATIENTCONSULT, the last
' nurse-recorded weight and insurance rows. Every method opens its own connection from
' AppSettings.GetConnectionString, binds positional "?" values through AddTextParameter, and
' disposes the command and connection in Finally. Hospital and user codes come from HttpContext
' session values, so these methods need a live web request. Failures are logged with
' SaveTextToFile. GetPatientMessage and UpdatePatientPhoto then return False, LoadInsuranceDetails
' returns Nothing, and the rest rethrow a wrapped exception.
Imports System.Data
Imports System.Data.OleDb
Imports System.Globalization
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class PatientDAL

    ''' <summary>
    ''' OleDb binds "?" placeholders by position, not by name, so callers must add values in the
    ''' same order as the placeholders in the SQL. Every value is bound as a string, and a Nothing
    ''' value becomes an empty string through Convert.ToString.
    ''' </summary>
    Private Shared Sub AddTextParameter(ByVal Cmd As OleDbCommand, ByVal Value As Object)
        Cmd.Parameters.AddWithValue("?", Convert.ToString(Value))
    End Sub

#Region "Get Patient Message"

    ''' <summary>
    ''' Returns True only when the blockpatient row has PTC_STOP = 'Y'. PatientMessage is set only
    ''' when a row exists, so with no row the caller's value is left unchanged and the result is
    ''' False. Only the first row is read.
    ''' </summary>
    Public Function GetPatientMessage(ByVal PatientNo As String, ByRef PatientMessage As String) As Boolean
        Dim IsStop = False
        Dim _AppSettings As New AppSettings
        Dim cn As New OleDbConnection
        Dim Cmd As New OleDbCommand

        Dim Sqlqry As String = ""

        Try
            cn.ConnectionString = _AppSettings.GetConnectionString()
            cn.Open()
            Cmd.Connection = cn

            ' nvl turns a null PTC_STOP into 'N', so GetString(1) always gets text to compare
            ' against "Y".
            Sqlqry = " Select PTC_DESC, nvl(PTC_STOP,'N') PTC_STOP from blockpatient where PT_NO=? "
            Cmd.CommandText = Sqlqry
            AddTextParameter(Cmd, PatientNo)
            Using rsReader As OleDbDataReader = Cmd.ExecuteReader
                ' Read runs before HasRows is checked. On an empty result the branch is skipped
                ' and no column is read.
                rsReader.Read()
                If rsReader.HasRows Then
                    PatientMessage = rsReader.GetString(0).Trim
                    IsStop = IIf(rsReader.GetString(1) = "Y", True, False)
                End If
            End Using
            Return IsStop
        Catch ex As Exception
            ' The log text includes HttpContext.Current.Request.RawUrl, so logging itself relies
            ' on a current request. The same pattern repeats in every Catch below.
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            ' A failure returns False, which callers cannot tell apart from "not stopped".
            Return False
        Finally
            Cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
#End Region

#Region "UpdatePatientPhoto"
    ''' <summary>
    ''' UpdatePatientPhoto
    ''' </summary>
    Function UpdatePatientPhoto(ByVal PatientNo As String, ByVal FileName As String, ByVal UserCode As String) As Boolean
        Dim _AppSettings As New AppSettings
        Dim cn As New OleDbConnection
        Dim Cmd As New OleDbCommand
        Dim oDt As New DataTable
        Dim Sqlqry As String = ""

        Try
            cn.ConnectionString = _AppSettings.GetConnectionString()
            cn.Open()
            Cmd.Connection = cn
            ' Only the image file name is stored, not the image itself. FileName is bound first
            ' and PatientNo second, matching the two placeholders.
            Sqlqry = "Update patient set PTC_PATIENTIMAGENAME=? where PT_NO=?"
            Cmd.CommandText = Sqlqry
            AddTextParameter(Cmd, FileName)
            AddTextParameter(Cmd, PatientNo)
            Cmd.ExecuteNonQuery()
            cn.Close()
            ' The ExecuteNonQuery row count is not checked, so True is returned even when no
            ' patient row matched PatientNo.
            Return True
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return False
        Finally
            Cmd.Dispose()
            cn.Dispose()
        End Try

    End Function
#End Region

    ''' <summary>
    ''' With NewMode "Y", one DOCWISEPATREMARKS row per DO_CODE and PT_NO is kept. An existing row
    ''' is updated for non-blank text or deleted for blank text, and a new row is inserted when none
    ''' exists. Any other NewMode sets the patient-level alert on PATIENT instead. Returns True on
    ''' success and throws a wrapped exception on failure.
    ''' </summary>
    Public Function SavePatientRemarks(ByVal PatientNo As String, ByVal PtRemarks As String, Optional ByVal _docode As String = "", Optional ByVal _DpCode As String = "", Optional ByVal Remarksfor As String = "", Optional ByVal NewMode As String = "", Optional ByVal Status As String = "")
        Dim _AppSettings As New AppSettings
        Dim cn As New OleDbConnection
        Dim Cmd As New OleDbCommand
        Dim Sqlqry As String = ""
        Dim drCount As Integer = 0
        Dim _table As New DataTable

        Try
            cn.ConnectionString = _AppSettings.GetConnectionString()
            cn.Open()
            sClinicalUser = _AppSettings.GetClinicalUser
            Cmd.Connection = cn

            If NewMode = "Y" Then

                ' The rows are loaded into _table only to learn whether this doctor already has a
                ' remark for the patient.
                Sqlqry = "SELECT DRC_REMARKS,DRC_VIEWSTATUS FROM DOCWISEPATREMARKS  where  DOCWISEPATREMARKS.DO_CODE =? AND PT_NO = ? "

                Cmd.CommandText = Sqlqry
                AddTextParameter(Cmd, _docode)
                AddTextParameter(Cmd, PatientNo)

                Using rsReader As OleDbDataReader = Cmd.ExecuteReader()
                    _table.Load(rsReader)
                End Using
                ' The same command is reused for the next statement. Without clearing, the two
                ' parameters bound above would stay and shift every later placeholder by two.
                Cmd.Parameters.Clear()

                If _table.Rows.Count > 0 Then

                    ' A whitespace-only remark deletes the row rather than storing empty text.
                    ' Only this existing-row branch checks for blank text; the insert branch below
                    ' stores whatever text it is given.
                    If PtRemarks.Trim <> "" Then
                        ' DRD_DATE and DRD_EDTDATE are both reset to the database sysdate.
                        ' Remarksfor is written to DRC_VIEWSTATUS, and MH_CODE and US_CODE come
                        ' from the session values "HoCode" and "UserCode".
                        Sqlqry = "UPDATE DOCWISEPATREMARKS SET DRC_REMARKS=?,DRD_DATE=sysdate,DRC_VIEWSTATUS =?,DRD_EDTDATE=sysdate,"
                        Sqlqry = Sqlqry & "MH_CODE = ? , US_CODE= ?, DP_CODE=? "
                        Sqlqry = Sqlqry & " where  DOCWISEPATREMARKS.DO_CODE =? AND PT_NO = ?"
                        Cmd.CommandText = Sqlqry
                        AddTextParameter(Cmd, PtRemarks)
                        AddTextParameter(Cmd, Remarksfor)
                        AddTextParameter(Cmd, HttpContext.Current.Session("HoCode"))
                        AddTextParameter(Cmd, HttpContext.Current.Session("UserCode"))
                        AddTextParameter(Cmd, _DpCode)
                        AddTextParameter(Cmd, _docode)
                        AddTextParameter(Cmd, PatientNo)
                        Cmd.ExecuteNonQuery()
                    Else
                        Sqlqry = "DELETE FROM  DOCWISEPATREMARKS "
                        Sqlqry = Sqlqry & " where  DOCWISEPATREMARKS.DO_CODE =? AND PT_NO = ?"
                        Cmd.CommandText = Sqlqry
                        AddTextParameter(Cmd, _docode)
                        AddTextParameter(Cmd, PatientNo)
                        Cmd.ExecuteNonQuery()
                    End If

                Else

                    ' The next serial number is the table-wide maximum plus one, and nvl makes it
                    ' 1 for an empty table. For example, a maximum DRN_SLNO of 41 gives 42.
                    Sqlqry = "select nvl(max(DRN_SLNO),0)+1 DRNSLNO from DOCWISEPATREMARKS "
                    Cmd.CommandText = Sqlqry
                    drCount = CInt(Cmd.ExecuteScalar())

                    Sqlqry = " INSERT INTO DOCWISEPATREMARKS(DRN_SLNO,PT_NO,DO_CODE,DP_CODE,DRD_DATE,DRC_REMARKS,DRC_VIEWSTATUS,DRD_EDTDATE,MH_CODE,US_CODE) "
                    ' The serial number is embedded as a literal, not bound. The seven "?" values
                    ' that follow therefore map in order to PT_NO, DO_CODE, DP_CODE, DRC_REMARKS,
                    ' DRC_VIEWSTATUS, MH_CODE and US_CODE.
                    Sqlqry = Sqlqry & "  VALUES('" & drCount & "',?,?,?, sysdate,?,?,sysdate, "
                    Sqlqry = Sqlqry & " ?,?)"
                    Cmd.CommandText = Sqlqry
                    AddTextParameter(Cmd, PatientNo)
                    AddTextParameter(Cmd, _docode)
                    AddTextParameter(Cmd, _DpCode)
                    AddTextParameter(Cmd, PtRemarks)
                    AddTextParameter(Cmd, Remarksfor)
                    AddTextParameter(Cmd, HttpContext.Current.Session("HoCode"))
                    AddTextParameter(Cmd, HttpContext.Current.Session("UserCode"))
                    Cmd.ExecuteScalar()

                End If

            Else

                ' This branch always sets Ptc_alert to 'Y', even when the trimmed remark is empty.
                ' The text is trimmed here but not in the doctor-wise branch.
                Sqlqry = " UPDATE PATIENT  "
                Sqlqry = Sqlqry & " SET Ptc_alert = 'Y', ptc_alertrem = ? "
                Sqlqry = Sqlqry & " WHERE PT_NO = ? "
                Cmd.CommandText = Sqlqry
                AddTextParameter(Cmd, PtRemarks.Trim)
                AddTextParameter(Cmd, PatientNo)
                ' ExecuteScalar still executes the UPDATE; its return value is ignored.
                Cmd.ExecuteScalar()

            End If

            cn.Close()
            Return True
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            ' The original exception is kept as the inner exception, so callers see a fixed
            ' message with the database error underneath.
            Throw New Exception("Failed to Save Patient Remarks", ex)
        Finally
            Cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns every column of the IPPATIENTCONSULT row or rows whose OPN_KEY is the highest key
    ''' for this patient and visit that has IPD_PREDISDATE set. The result is then limited to the
    ''' session hospital code. The sClinicalUser value is concatenated directly before each table
    ''' name.
    ''' </summary>
    Public Function LoadApproxDisDate(ByVal PtNo As String, ByVal Vsc_Slno As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim cn As New OleDbConnection
        Dim Cmd As New OleDbCommand
        Dim _table As New DataTable
        Dim Sqlqry As String = ""
        Try
            cn.ConnectionString = _AppSettings.GetConnectionString()
            cn.Open()
            sClinicalUser = _AppSettings.GetClinicalUser
            Cmd.Connection = cn

            Sqlqry = " SELECT * "
            Sqlqry = Sqlqry & "  FROM " & sClinicalUser & "IPPATIENTCONSULT "
            Sqlqry += " WHERE OPN_KEY = "
            ' When no row has a predicted discharge date, NVL yields 0 and the outer filter looks
            ' for OPN_KEY = 0. SaveApproximateDischargeDate assigns keys from max+1 starting at 1,
            ' so it never creates such a row.
            Sqlqry += "          NVL ( "
            Sqlqry += "             (SELECT MAX (OPN_KEY) "
            Sqlqry = Sqlqry & "                FROM " & sClinicalUser & "IPPATIENTCONSULT "
            Sqlqry = Sqlqry & "               WHERE     PT_NO = ? "
            Sqlqry = Sqlqry & "                     AND VSC_SLNO = ? "
            Sqlqry += "                     AND IPD_PREDISDATE IS NOT NULL),0) "
            ' The hospital filter applies only to the outer query, while the MAX subquery looks
            ' across all IPC_MHCODE values. If the latest key belongs to another hospital code,
            ' the result is empty.
            Sqlqry = Sqlqry & " AND IPC_MHCODE=? "

            Cmd.CommandText = Sqlqry
            AddTextParameter(Cmd, PtNo)
            AddTextParameter(Cmd, Vsc_Slno)
            ' The three values match, in order, PT_NO and VSC_SLNO in the subquery and IPC_MHCODE
            ' in the outer query.
            AddTextParameter(Cmd, HttpContext.Current.Session("hoCode"))
            Using rsReader As OleDbDataReader = Cmd.ExecuteReader()
                _table.Load(rsReader)
            End Using
            cn.Close()
            Return _table
        Catch ex As Exception

            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to LoadApproxDisDate", ex)
        Finally
            Cmd.Dispose()
            cn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Keeps at most one consult row per patient, visit and day for the predicted discharge date.
    ''' If today's row is missing, it inserts one with a new OPN_KEY; otherwise it updates
    ''' IPD_PREDISDATE on today's rows. Both paths return True. The new key is written back into
    ''' _IPConsultDto.OpnKey, so the caller sees it.
    ''' </summary>
    Public Function SaveApproximateDischargeDate(ByVal _IPConsultDto As IPConsultDto)
        Dim _AppSettings As New AppSettings
        Dim cn As New OleDbConnection
        Dim Cmd As New OleDbCommand
        Dim _table As New DataTable
        Dim Sqlqry As String = ""
        Try
            cn.ConnectionString = _AppSettings.GetConnectionString()
            cn.Open()
            sClinicalUser = _AppSettings.GetClinicalUser
            Cmd.Connection = cn
            Sqlqry = " Select * from " & sClinicalUser & "IPPATIENTCONSULT "
            Sqlqry += " WHERE "
            Sqlqry = Sqlqry & " PT_NO=? "
            ' "Today" is the web server's local date, not the database sysdate. The date is
            ' formatted with InvariantCulture and the same dd/MM/yyyy mask that to_date uses, so
            ' the server culture cannot reorder day and month; for example, day 5 of month 3
            ' becomes "05/03/" followed by the year.
            Sqlqry = Sqlqry & " AND trunc(VSD_DATE)= to_date('" & DateTime.Today.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"
            Sqlqry = Sqlqry & "                     AND VSC_SLNO = ? "
            Sqlqry = Sqlqry & " AND IPC_MHCODE=? "


            Cmd.CommandText = Sqlqry
            AddTextParameter(Cmd, _IPConsultDto.PatientNo)
            AddTextParameter(Cmd, _IPConsultDto.VisitSlNo)
            AddTextParameter(Cmd, HttpContext.Current.Session("hoCode"))
            Using rsReader As OleDbDataReader = Cmd.ExecuteReader()
                _table.Load(rsReader)
            End Using
            ' The command is reused for the insert or update, so the three select parameters must
            ' be removed first.
            Cmd.Parameters.Clear()

            If _table.Rows.Count = 0 Then
                ' The key is the table-wide maximum OPN_KEY plus one, or 1 when the table is
                ' empty. It is read before the insert and embedded as a literal.
                Sqlqry = "select nvl(max(OPN_KEY),0)+1 MaxSlNo from " & sClinicalUser & "ippatientconsult"
                Cmd.CommandText = Sqlqry
                _IPConsultDto.OpnKey = CLng(Cmd.ExecuteScalar())

                With _IPConsultDto
                    Sqlqry = " Insert into " & sClinicalUser & "IPpatientconsult(OPN_KEY,VSC_SLNO,PT_NO, DO_CODE,VSD_DATE,US_CODE,ENT_DATE,IPC_MHCODE,IPD_PREDISDATE) "
                    Sqlqry += "values ("
                    Sqlqry += .OpnKey & ","
                    ' The five placeholders are bound below in column order: VSC_SLNO, PT_NO,
                    ' DO_CODE, US_CODE and IPC_MHCODE. Adding parameters before CommandText is set
                    ' works because only their order matters.
                    Sqlqry += "?,"
                    Sqlqry += "?,"
                    Sqlqry += "?,"
                    ' VSD_DATE takes the web server's current time in 24-hour form to match hh24,
                    ' while ENT_DATE takes the database sysdate. The two columns can therefore
                    ' reflect different clocks.
                    Sqlqry += "to_date('" & DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'),"
                    Sqlqry += "?,"
                    Sqlqry += "sysdate,"
                    ' Only the day part of ApproxDischargeDate is kept; any time of day is dropped
                    ' by the format.
                    Sqlqry += "?,to_date('" & .ApproxDischargeDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy'))"
                    AddTextParameter(Cmd, .VisitSlNo)
                    AddTextParameter(Cmd, .PatientNo)
                    AddTextParameter(Cmd, .DoctorCode)
                    AddTextParameter(Cmd, HttpContext.Current.Session("UserCode"))
                    AddTextParameter(Cmd, HttpContext.Current.Session("hoCode"))
                End With
                Cmd.CommandText = Sqlqry
                Cmd.ExecuteNonQuery()
                Return True

            End If
            ' The insert branch returns, so this is reached only when today's row exists.
            If _table.Rows.Count > 0 Then
                ' This update filters on patient, visit and today's VSD_DATE but not on
                ' IPC_MHCODE. It can therefore touch today's rows for the same patient and visit
                ' under any hospital code.
                Sqlqry = " UPDATE " & sClinicalUser & "IPPATIENTCONSULT "
                Sqlqry = Sqlqry & "   SET IPD_PREDISDATE =TO_DATE ('" & _IPConsultDto.ApproxDischargeDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy') "
                Sqlqry += " WHERE "
                Sqlqry = Sqlqry & " PT_NO=? "
                Sqlqry = Sqlqry & " AND VSC_SLNO = ? "
                Sqlqry = Sqlqry & " AND trunc(VSD_DATE)= to_date('" & DateTime.Today.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"
                Cmd.CommandText = Sqlqry
                AddTextParameter(Cmd, _IPConsultDto.PatientNo)
                AddTextParameter(Cmd, _IPConsultDto.VisitSlNo)
                Cmd.ExecuteScalar()

                Return True
            End If
            cn.Close()

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to Save Patient Approximate Discharge Date", ex)
        Finally
            Cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns OPN_WEIGHT from the patient's most recent NURSE_ASSESSMENT entry with a positive
    ''' weight. Zero and null weights are skipped, so an older positive reading wins over a newer
    ''' empty one.
    ''' </summary>
    Public Function GetPatientLastWeight(ByVal PatientNo As String) As Double
        Dim _AppSettings As New AppSettings
        Dim cn As New OleDbConnection
        Dim Cmd As New OleDbCommand
        Dim WeightCount As Double = 0
        Dim Sqlqry As String = ""

        Try
            cn.ConnectionString = _AppSettings.GetConnectionString()
            cn.Open()
            sClinicalUser = _AppSettings.GetClinicalUser
            Cmd.Connection = cn

            Sqlqry = " select NVL(OPN_WEIGHT,0) OPN_WEIGHT "
            Sqlqry = Sqlqry & "from " & sClinicalUser & "NURSE_ASSESSMENT "
            Sqlqry = Sqlqry & "where  OPN_WEIGHT > 0 and PT_NO=? "

            ' ENT_DATE must equal the patient's latest ENT_DATE among positive-weight rows. If
            ' several rows share that timestamp, ExecuteScalar returns the first row the database
            ' yields.
            Sqlqry += "And ENT_DATE IN "
            Sqlqry += "(SELECT MAX(ENT_DATE) from " & sClinicalUser & "NURSE_ASSESSMENT   where  OPN_WEIGHT > 0 and PT_NO=?) "
            Cmd.CommandText = Sqlqry
            ' PatientNo is bound twice because the outer query and the subquery each have their
            ' own placeholder.
            AddTextParameter(Cmd, PatientNo)
            AddTextParameter(Cmd, PatientNo)
            ' With no matching row, ExecuteScalar returns Nothing, and CDbl(Nothing) gives 0. A
            ' patient with no recorded weight therefore gets 0 rather than an error.
            WeightCount = CDbl(Cmd.ExecuteScalar())

            cn.Close()

            Return WeightCount
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to Load GetPatientLastWeight", ex)
        Finally
            Cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Load Insurance Details of Selected Patient
    ''' </summary>
    ''' <returns>
    ''' Datatable contains Insurance Details of Selected Patient
    ''' </returns>
    Public Function LoadInsuranceDetails(ByVal PatientNo As String, Optional ByVal VscSlNo As String = "", Optional ByVal policy As String = "") As DataTable
        Dim _AppSettings As New AppSettings
        Dim ocn As New OleDbConnection
        Dim oCmd As New OleDbCommand
        Dim oDt As New DataTable
        Dim Sqlqry As String = ""

        Try
            ocn.ConnectionString = _AppSettings.GetConnectionString()
            ocn.Open()

            If policy = "" Then
                ' The first UNION branch returns policies without a TPA: Tp_Code is null, the
                ' policy joins on In_Code and Po_Code, and Tpaname is NULL. The second returns
                ' policies with a TPA: the policy joins on Tp_Code and Po_Code, and Tpamaster
                ' supplies Tpaname. Tpareq is 'Y' when Tp_Code is set and 'N' otherwise. Rows from
                ' both branches are sorted together by Ins_Slno.
                Sqlqry = "Select Decode(Nvl(A.Tp_Code,'N'),'N','N','Y') Tpareq,A.Tp_Code,A.Tpa_Id, A.In_Code,A.Ins_Policyno,A.Po_Code,A.Or_Code,A.Ind_Pfdate,A.Ind_Pto, A.Op_Deductamt,A.Op_Copaymentper,A.Op_Copayment,A.Ind_Maxlimit,A.Us_Code, A.Ins_Slno,A.Pt_No,A.Inc_Memberid,A.Poc_Type,'' Sc_Code,A.Visit_Reason, A.Ph_Copaymentper,A.Eddate,A.Ip_Copaymentper,A.Phip_Copaymentper, A.Ind_Ipmaxlimit,A.Op_Concopaymentper,A.Op_Copayforall, Nvl(A.Op_Coperbasedon,'N') Op_Coperbasedon,A.Op_Maxceiling,A.Ins_Cardfilename, A.Opn_Deductper,A.Opn_Prodeductper,A.Opn_Phdeductper,A.Opn_Prodeductamt, A.Opn_Phdeductamt,Nvl(A.Inc_Schemebasedon,'P') Inc_Schemebasedon,B.Inc_Desc Inscompany, C.Poc_Name Policyname,A.Tp_Code Tpcode,NULL Tpaname,C.Sc_Code Schemecode,E.Scc_Desc Schemename From Patinsurance A,Insurancemaster B,Policymaster C,Schememast E Where Pt_No = ? And A.In_Code = B.In_Code And A.In_Code = C.In_Code And A.Po_Code = C.Po_Code And A.Tp_Code Is Null And C.Sc_Code = E.Sc_Code And A.Ptc_Mhcode = ? And C.Mh_Code = ? Union All Select Decode(Nvl(A.Tp_Code,'N'),'N','N','Y') Tpareq,A.Tp_Code,A.Tpa_Id, A.In_Code,A.Ins_Policyno,A.Po_Code,A.Or_Code,A.Ind_Pfdate,A.Ind_Pto, A.Op_Deductamt,A.Op_Copaymentper,A.Op_Copayment,A.Ind_Maxlimit,A.Us_Code, A.Ins_Slno,A.Pt_No,A.Inc_Memberid,A.Poc_Type,'' Sc_Code,A.Visit_Reason, A.Ph_Copaymentper,A.Eddate,A.Ip_Copaymentper,A.Phip_Copaymentper, A.Ind_Ipmaxlimit,A.Op_Concopaymentper,A.Op_Copayforall, Nvl(A.Op_Coperbasedon,'N') Op_Coperbasedon,A.Op_Maxceiling,A.Ins_Cardfilename, A.Opn_Deductper,A.Opn_Prodeductper,A.Opn_Phdeductper,A.Opn_Prodeductamt, A.Opn_Phdeductamt,Nvl(A.Inc_Schemebasedon,'P') Inc_Schemebasedon,B.Inc_Desc Inscompany, C.Poc_Name Policyname,A.Tp_Code Tpcode,D.Tpa_Name Tpaname,C.Sc_Code Schemecode,E.Scc_Desc Schemename From Patinsurance A,Insurancemaster B,Policymaster C,Tpamaster D,Schememast E Where Pt_No = ? And A.In_Code = B.In_Code And A.Tp_Code = C.Tp_Code And A.Po_Code = C.Po_Code And A.Tp_Code = D.Tp_Code And A.Tp_Code Is Not Null And C.Sc_Code = E.Sc_Code And A.Ptc_Mhcode = ? And C.Mh_Code = ? Order By Ins_Slno"
                ' The six values follow placeholder order: patient number, then the session
                ' hospital code for Ptc_Mhcode and for Mh_Code, repeated for the second branch. A
                ' missing "HoCode" session value makes ToString throw, which ends in the Catch.
                AddTextParameter(oCmd, PatientNo)
                AddTextParameter(oCmd, HttpContext.Current.Session("HoCode").ToString.Trim)
                AddTextParameter(oCmd, HttpContext.Current.Session("HoCode").ToString.Trim)
                AddTextParameter(oCmd, PatientNo)
                AddTextParameter(oCmd, HttpContext.Current.Session("HoCode").ToString.Trim)
                AddTextParameter(oCmd, HttpContext.Current.Session("HoCode").ToString.Trim)
            End If


            oCmd.Connection = ocn
            oCmd.CommandText = Sqlqry
            Using orsReader As OleDbDataReader = oCmd.ExecuteReader
                oDt.Load(orsReader)
            End Using
            ocn.Close()
            Return oDt

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            ' Any failure returns Nothing instead of a DataTable, so callers must check for
            ' Nothing before reading rows.
            Return Nothing
        Finally
            oCmd.Dispose()
            ocn.Dispose()
        End Try
    End Function

End Class
