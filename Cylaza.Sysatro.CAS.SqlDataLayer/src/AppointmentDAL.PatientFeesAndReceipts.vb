' Data-access methods that read appointment fees, consultation fee strings, hospital and counter
' settings, and receipt status or lines from an Oracle database over OLE DB. GetFeesForPatient is
' the main path: it loads the hospital's parameter row, may check the renewal period, then builds
' a UNION ALL query whose rows (each tagged AD, RN or CN) form the fee table. Each method opens
' its own connection, binds positional "?" parameters in the same order as the placeholders appear
' in the SQL text, and returns the query result. On any exception, each method logs the error and
' returns Nothing instead of throwing.
Imports Microsoft.VisualBasic
Imports System
Imports System.Linq
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core


Partial Public Class AppointmentDAL
    ''' <summary>
    ''' Returns one row per fee with columns PD_CODE, PDC_DESC, FEE, TYP and FeesColumn, or Nothing
    ''' if any step throws. AppTakenFrom and the portal's fee type choose between two query shapes,
    ''' and ConsultType picks which portal consultation fee is used. The method may set
    ''' dto.PatientType, so the caller sees that change.
    ''' </summary>
    Public Function GetFeesForPatient(ByVal dto As PatientDto, ByVal AppFee As AppFeeCalcDTO, Optional ByVal AppTakenFrom As String = "", Optional ByVal ConsultType As String = "D") As DataTable
        Dim appSettings As New AppSettings()
        Dim con As New OleDbConnection()
        Dim cmd As New OleDbCommand()
        Dim dtdetl As New DataTable()
        Dim dtPortalParams As New DataTable()
        Dim IsRenPrd As Boolean
        ' Assigning Nothing to a DateTime gives DateTime.MinValue, not a null date.
        Dim PtdRenewDate As DateTime = Nothing
        Dim ReqDate As DateTime = Nothing
        Dim RenewDate As DateTime = Nothing
        Dim strSQL As String = ""
        Dim cf As New ClassDbFunctions
        Dim strPar As String
        IsRenPrd = False
        Try
            con.ConnectionString = appSettings.GetConnectionString
            con.Open()
            cmd.Connection = con
            Dim sPtReDt As String = cf.GetDateString(dto.PtdRenewDate, "dd/MM/yyyy HH:mm:ss")
            Dim sSysDt As String = cf.GetDateString(DateTime.Now.Date, "dd/MM/yyyy") & "00:00:00"
            ' sAppDt and sPtReDt are inserted into the SQL text as TO_DATE literals, so their
            ' formats must match the Oracle format masks used below.
            Dim sAppDt As String = cf.GetDateString(AppFee.RequiredDate, "dd/MM/yyyy")
            cf.ConvertToDate(sPtReDt, PtdRenewDate, "dd/MM/yyyy HH:mm:ss")
            cf.ConvertToDate(sSysDt, RenewDate, "dd/MM/yyyy HH:mm:ss")
            cf.ConvertToDate(sAppDt, ReqDate, "dd/MM/yyy")
            ' The (+) outer join to portalsettings keeps the VW_OPPARAM row even when a hospital
            ' has no portal settings, so the NVL defaults apply. OPC_PTCODE falls back to the
            ' portal patient type and then to the largest PT_CODE.
            strSQL = "SELECT nvl(VW_OPPARAM.opn_regfee,0) OPN_REGFEE, nvl(VW_OPPARAM.OPN_RENPRD,0) OPN_RENPRD,NVL(VW_OPPARAM.OPC_RENTYPE,'D') OPC_RENTYPE,"
            strSQL += "nvl(VW_OPPARAM.OPC_PTCODE,nvl(b.PSC_PATTYPE,(Select max(PT_CODE) from pattype))) OPC_PTCODE,nvl(PSC_APPFEETYPE,'R') PSC_APPFEETYPE FROM VW_OPPARAM,portalsettings B  "
            strSQL &= "WHERE VW_OPPARAM.MH_CODE= ? and VW_OPPARAM.mh_code=b.mh_code(+) "
            ' OLE DB binds parameters by position, not by name. Each AddWithValue must therefore
            ' follow the order of the "?" marks in strSQL. A null hospital code is sent as an
            ' empty string.
            cmd.Parameters.AddWithValue("?", If(dto.MultiHospitalCode, ""))
            cmd.CommandText = strSQL
            Using dr As OleDbDataReader = cmd.ExecuteReader

                dtPortalParams.Load(dr)
            End Using
            ' Both checks throw into the Catch below, so a hospital without a parameter row logs
            ' the error and makes the method return Nothing.
            If IsNothing(dtPortalParams) Then
                Throw New Exception("Parameter is not set in OPParam_Multi")
            End If
            If dtPortalParams.Rows.Count = 0 Then
                Throw New Exception("Parameter is not set in OPParam_Multi")
            End If
            ' This runs before the fee query is built because dto.PatientType is passed to
            ' CONSULTATIONFEECAL below. A blank type is replaced with the default from the
            ' parameter row.
            If String.IsNullOrEmpty(dto.PatientType) Then dto.PatientType = dtPortalParams.Rows(0)("OPC_PTCODE")
            ' The renewal check runs only for an existing patient number. IsRenPrd therefore stays
            ' False for new patients, and the registration row and the renewal row below can never
            ' both appear.
            If Not String.IsNullOrEmpty(dto.PtNo) Then
                ' CHK_RENW takes the patient's renewal date, the appointment date, the renewal
                ' period and the renewal type. A scalar result of 1 marks the appointment as
                ' falling in a renewal period.
                strSQL = "SELECT CHK_RENW(TO_DATE('" & sPtReDt & "','dd/MM/yyyy hh24:mi:ss'),TO_DATE('" & sAppDt & "','dd/MM/yyyy hh24:mi:ss')," & dtPortalParams.Rows(0)("OPN_RENPRD") & ",'" & dtPortalParams.Rows(0)("OPC_RENTYPE") & "' ) FROM DUAL "
                ' The MH_CODE parameter from the first query is cleared because this statement has
                ' no placeholders.
                cmd.Parameters.Clear()
                cmd.CommandText = strSQL
                Dim obj As Object = cmd.ExecuteScalar
                If Val(obj) = 1 Then
                    IsRenPrd = True
                Else IsRenPrd = False
                End If
            End If
            ' The portal fee type is used only for portal bookings. Every other caller takes the
            ' "R" query, and an empty portal value also falls back to "R".
            If AppTakenFrom = "PATIENTPORTAL" Then strPar = dtPortalParams.Rows(0)("PSC_APPFEETYPE") & "" Else strPar = "R"
            If String.IsNullOrEmpty(strPar) Then strPar = "R"
            ' The "R" query unions the advance-fee row with an optional registration row (no
            ' PtNo), an optional renewal row (IsRenPrd) and the consultation row. Each optional
            ' part adds its own trailing UNION ALL, so the consultation row closes the chain. A
            ' row disappears when its code has no PRODESCRIPTION match.
            If strPar = "R" Then
                cmd.Parameters.Clear()
                strSQL = " SELECT PD_CODE,  "
                strSQL &= "       PDC_DESC,  "
                strSQL &= "       FEE,TYP, FeesColumn "
                strSQL &= "FROM   ("
                ' Portal bookings take the advance code and fee from portalsettings. Other
                ' bookings take them from VW_OPPARAM.
                If AppTakenFrom = "PATIENTPORTAL" Then
                    strSQL &= "  Select  portalsettings.PSC_ADVCODE PD_CODE,prodescription.PDC_DESC, "
                    strSQL &= "               nvl(PORTALSETTINGS.PSN_ADVFEE,0) FEE,'AD' TYP,'' FeesColumn "
                    strSQL &= "                from portalsettings,prodescription where portalsettings.PSC_ADVCODE=PRODESCRIPTION.PD_CODE and "
                    strSQL &= "               PORTALSETTINGS.MH_CODE=?  "
                    cmd.Parameters.AddWithValue("?", If(dto.MultiHospitalCode, ""))
                Else
                    strSQL &= "     SELECT VW_OPPARAM.OPC_ADVCODE      PD_CODE,  "
                    strSQL &= "               ADV.PDC_DESC             PDC_DESC,  "
                    strSQL &= "               nvl(VW_OPPARAM.OPN_ADVFEE,0) FEE,'AD' TYP, '' FeesColumn  "
                    strSQL &= "        FROM   VW_OPPARAM,  "
                    strSQL &= "               PRODESCRIPTION ADV  "
                    strSQL &= "        WHERE  VW_OPPARAM.OPC_ADVCODE = ADV.PD_CODE  "
                    strSQL &= "               AND VW_OPPARAM.MH_CODE = ?  "
                    cmd.Parameters.AddWithValue("?", If(dto.MultiHospitalCode, ""))
                End If
                ' This UNION ALL always follows the advance row, because at least the consultation
                ' row comes after it.
                strSQL &= "        UNION ALL  "
                If String.IsNullOrEmpty(dto.PtNo) Then
                    strSQL &= " SELECT VW_OPPARAM.OPC_REGCODE      PD_CODE,  "
                    strSQL &= "               REN.PDC_DESC             PDC_DESC,  "
                    strSQL &= "               nvl( VW_OPPARAM.opn_regfee,0) FEE,'RN' TYP,'' FeesColumn  "
                    strSQL &= "        FROM   VW_OPPARAM,  "
                    strSQL &= "               PRODESCRIPTION REN  "
                    strSQL &= "        WHERE  VW_OPPARAM.OPC_REGCODE = REN.PD_CODE  "
                    strSQL &= "               AND VW_OPPARAM.MH_CODE = ?  "
                    cmd.Parameters.AddWithValue("?", If(dto.MultiHospitalCode, ""))
                    strSQL &= "        UNION ALL  "
                End If
                If IsRenPrd Then
                    strSQL &= " SELECT VW_OPPARAM.OPC_RENCODE      PD_CODE,  "
                    strSQL &= "               REN.PDC_DESC             PDC_DESC,  "
                    strSQL &= "               NVL(VW_OPPARAM.OPN_RENFEE,0) FEE,'RN' TYP,'' FeesColumn  "
                    strSQL &= "        FROM   VW_OPPARAM,  "
                    strSQL &= "               PRODESCRIPTION REN  "
                    strSQL &= "        WHERE  VW_OPPARAM.OPC_RENCODE = REN.PD_CODE  "
                    strSQL &= "               AND VW_OPPARAM.MH_CODE = ?  "
                    cmd.Parameters.AddWithValue("?", If(dto.MultiHospitalCode, ""))
                    strSQL &= "        UNION ALL  "
                End If
                ' The consultation fee comes from the database function CONSULTATIONFEECAL, which
                ' is called three times with the same five bound values in the same order. Twice
                ' it supplies the numeric FEE and once the raw FeesColumn string.
                strSQL &= "        SELECT VW_OPPARAM.OPC_CONCODE  "
                strSQL &= "               PD_CODE,  "
                strSQL &= "               CONS.PDC_DESC,  "
                ' FEE is the text before the first comma of the function result. For "250,0",
                ' INSTR finds the comma at 4, and SUBSTR(…,0,3) gives "250", which TO_NUMBER turns
                ' into 250 (Oracle treats start position 0 as 1). If there is no comma, the length
                ' becomes -1 and SUBSTR returns null.
                strSQL &= "               TO_NUMBER(SUBSTR((SELECT CONSULTATIONFEECAL(?, ?,  "
                ' Each function call binds PtNo, Doctor, SchemeCode, PatientType and
                ' MultiHospitalCode. For an existing patient in a renewal period, the query holds
                ' 18 parameters: 1 advance, 1 renewal and 16 in the consultation row.
                cmd.Parameters.AddWithValue("?", If(dto.PtNo, ""))
                cmd.Parameters.AddWithValue("?", If(AppFee.Doctor, ""))
                strSQL &= "                                        '',  "
                strSQL &= "                                        TO_DATE('" & sAppDt & "','dd/MM/yyyy'), ?,  "
                cmd.Parameters.AddWithValue("?", If(dto.SchemeCode, ""))
                strSQL &= "                                                  ?,  "
                cmd.Parameters.AddWithValue("?", If(dto.PatientType, ""))
                strSQL &= "                                                         ?, '',  "
                cmd.Parameters.AddWithValue("?", If(dto.MultiHospitalCode, ""))
                strSQL &= "                                                                 '')  "
                strSQL &= "                                 FROM   DUAL), 0,  "
                strSQL &= "                         INSTR((SELECT CONSULTATIONFEECAL(  "
                strSQL &= "                                       ?  "
                cmd.Parameters.AddWithValue("?", If(dto.PtNo, ""))
                strSQL &= "                                       , ?,  "
                cmd.Parameters.AddWithValue("?", If(AppFee.Doctor, ""))
                strSQL &= "                                       '', TO_DATE('" & sAppDt & "','dd/MM/yyyy'), ?,  "
                cmd.Parameters.AddWithValue("?", If(dto.SchemeCode, ""))
                strSQL &= "                                       ?  "
                cmd.Parameters.AddWithValue("?", If(dto.PatientType, ""))
                strSQL &= "                                       ,  "
                strSQL &= "                                       ?, '',  "
                cmd.Parameters.AddWithValue("?", If(dto.MultiHospitalCode, ""))
                strSQL &= "                                               ''  "
                strSQL &= "                                       )  "
                strSQL &= "                                FROM   DUAL), ',') - 1)) FEE,'CN' TYP ,"
                strSQL &= "  (SELECT CONSULTATIONFEECAL(  "
                strSQL &= "                                       ?  "
                cmd.Parameters.AddWithValue("?", If(dto.PtNo, ""))
                strSQL &= "                                       , ?,  "
                cmd.Parameters.AddWithValue("?", If(AppFee.Doctor, ""))
                strSQL &= "                                       '', TO_DATE('" & sAppDt & "','dd/MM/yyyy'), ?,  "
                cmd.Parameters.AddWithValue("?", If(dto.SchemeCode, ""))
                strSQL &= "                                       ?  "
                cmd.Parameters.AddWithValue("?", If(dto.PatientType, ""))
                strSQL &= "                                       ,  "
                strSQL &= "                                       ?, '',  "
                cmd.Parameters.AddWithValue("?", If(dto.MultiHospitalCode, ""))
                strSQL &= "                                               ''  "
                strSQL &= "                                       )  "
                strSQL &= "                                FROM   DUAL) FeesColumn"
                strSQL &= "        FROM   VW_OPPARAM,  "
                strSQL &= "               PRODESCRIPTION CONS  "
                strSQL &= "        WHERE  VW_OPPARAM.OPC_CONCODE = CONS.PD_CODE  "
                ' The closing parenthesis ends the inline view opened after "FROM (", and its
                ' MH_CODE parameter is bound last.
                strSQL &= "               AND VW_OPPARAM.MH_CODE = ?) "
                cmd.Parameters.AddWithValue("?", If(dto.MultiHospitalCode, ""))
            ElseIf strPar = "O" Then
                cmd.Parameters.Clear()
                strSQL = " SELECT PD_CODE,  "
                strSQL &= "       PDC_DESC,  "
                strSQL &= "       FEE,TYP, FeesColumn "
                strSQL &= "FROM   ("
                strSQL &= "  Select  portalsettings.PSC_ADVCODE PD_CODE,prodescription.PDC_DESC, "
                strSQL &= "               nvl(PORTALSETTINGS.PSN_ADVFEE,0) FEE,'AD' TYP,'' FeesColumn "
                strSQL &= "                from portalsettings,prodescription where portalsettings.PSC_ADVCODE=PRODESCRIPTION.PD_CODE and "
                strSQL &= "               PORTALSETTINGS.MH_CODE=?  "
                cmd.Parameters.AddWithValue("?", If(dto.MultiHospitalCode, ""))
                strSQL &= " UNION ALL"
                strSQL &= "  Select  portalsettings.PSC_REGCODE PD_CODE,prodescription.PDC_DESC, "
                strSQL &= "               nvl(PORTALSETTINGS.PSN_REGFEE,0) FEE,'RN' TYP,'' FeesColumn "
                strSQL &= "                from portalsettings,prodescription where portalsettings.PSC_REGCODE=PRODESCRIPTION.PD_CODE and "
                strSQL &= "               PORTALSETTINGS.MH_CODE=?  "
                cmd.Parameters.AddWithValue("?", If(dto.MultiHospitalCode, ""))
                ' ConsultType "V" uses the teleconsultation fee; every other value uses the
                ' standard consultation fee.
                If ConsultType = "V" Then
                    strSQL &= " UNION ALL "
                    strSQL &= "  Select  portalsettings.PSC_CONCODE PD_CODE,prodescription.PDC_DESC, "
                    ' Appending ',0' gives FeesColumn the same "amount,rest" comma form that the
                    ' "R" branch splits to get FEE.
                    strSQL &= "               nvl(PORTALSETTINGS.PSN_TELECONSULTFEE,0) FEE,'CN' TYP, nvl(PORTALSETTINGS.PSN_TELECONSULTFEE,0) ||',0' FeesColumn "
                    strSQL &= "                from portalsettings,prodescription where portalsettings.PSC_CONCODE=PRODESCRIPTION.PD_CODE and "
                    strSQL &= "               PORTALSETTINGS.MH_CODE=?  "
                    cmd.Parameters.AddWithValue("?", If(dto.MultiHospitalCode, ""))
                Else
                    strSQL &= " UNION ALL "
                    strSQL &= "  Select  portalsettings.PSC_CONCODE PD_CODE,prodescription.PDC_DESC, "
                    strSQL &= "               nvl(PORTALSETTINGS.PSN_CONFEE,0) FEE,'CN' TYP, nvl(PORTALSETTINGS.PSN_CONFEE,0) ||',0' FeesColumn "
                    strSQL &= "                from portalsettings,prodescription where portalsettings.PSC_CONCODE=PRODESCRIPTION.PD_CODE and "
                    strSQL &= "               PORTALSETTINGS.MH_CODE=?  "
                    cmd.Parameters.AddWithValue("?", If(dto.MultiHospitalCode, ""))
                End If
                ' This parenthesis closes the inline view opened after "FROM (".
                strSQL &= ") "
            End If
            ' strSQL and the parameter list at this point must come from the same branch, because
            ' the command sends both together.
            cmd.CommandText = strSQL
            Using dr2 As OleDbDataReader = cmd.ExecuteReader
                dtdetl.Load(dr2)
            End Using
            ' The connection is closed before returning. The Finally block still disposes the
            ' command and connection on every path.
            con.Close()
            Return dtdetl
        Catch ex As Exception
            ' The log entry records the class, the method, the exception message and the request's
            ' raw URL from HttpContext.Current. The method then returns Nothing, so callers must
            ' check for it rather than catch an exception.
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns the raw CONSULTATIONFEECAL string for a patient, doctor and appointment date. The
    ''' declaration has no return type, so the result is typed as Object. It uses the same five
    ''' positional parameters in the same order as GetFeesForPatient, so both report the same
    ''' consultation fee string.
    ''' </summary>
    Public Function GetConsultationParams(ByVal dto As PatientDto, ByVal AppFee As AppFeeCalcDTO)
        Dim appSettings As New AppSettings()
        Dim con As New OleDbConnection()
        Dim cmd As New OleDbCommand()
        Dim dtparam As New DataTable()
        Dim dtPortalParams As New DataTable()
        Dim IsRenPrd As Boolean
        Dim PtdRenewDate As DateTime = Nothing
        Dim ReqDate As DateTime = Nothing
        Dim RenewDate As DateTime = Nothing
        Dim strSQL As String = ""
        Dim cf As New ClassDbFunctions
        IsRenPrd = False
        Try
            con.ConnectionString = appSettings.GetConnectionString
            con.Open()
            cmd.Connection = con
            Dim sPtReDt As String = cf.GetDateString(dto.PtdRenewDate, "dd/MM/yyyy HH:mm:ss")
            Dim sSysDt As String = cf.GetDateString(DateTime.Now.Date, "dd/MM/yyyy") & "00:00:00"
            Dim sAppDt As String = cf.GetDateString(AppFee.RequiredDate, "dd/MM/yyyy")
            cf.ConvertToDate(sPtReDt, PtdRenewDate, "dd/MM/yyyy HH:mm:ss")
            cf.ConvertToDate(sSysDt, RenewDate, "dd/MM/yyyy HH:mm:ss")
            cf.ConvertToDate(sAppDt, ReqDate, "dd/MM/yyy")
            strSQL = "SELECT CONSULTATIONFEECAL(?, ?,  "
            cmd.Parameters.AddWithValue("?", If(dto.PtNo, ""))
            cmd.Parameters.AddWithValue("?", If(AppFee.Doctor, ""))
            strSQL &= "                                        '',  "
            ' Only sAppDt is used here; the appointment date is inserted as a literal, while the
            ' other inputs are bound.
            strSQL &= "                                        TO_DATE('" & sAppDt & "','dd/MM/yyyy'), ?,  "
            cmd.Parameters.AddWithValue("?", If(dto.SchemeCode, ""))
            strSQL &= "                                                  ?,  "
            cmd.Parameters.AddWithValue("?", If(dto.PatientType, ""))
            strSQL &= "                                                         ?, '',  "
            cmd.Parameters.AddWithValue("?", If(dto.MultiHospitalCode, ""))
            strSQL &= "                                                                 '')  "
            strSQL &= "                                 FROM   DUAL"
            cmd.CommandText = strSQL
            ' ExecuteScalar returns the first column of the first row, here the function's full
            ' comma-separated result.
            Dim obj As Object = cmd.ExecuteScalar
            con.Close()
            Return obj
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reads the hospital's credit card expiry flag, with a null column replaced by 'N'.
    ''' ExecuteScalar takes the first row of HOSPITAL, and an empty table yields Nothing.
    ''' </summary>
    Public Function GetCreditCardExp() As String
        Dim appSettings As New AppSettings()
        Dim con As New OleDbConnection()
        Dim cmd As New OleDbCommand()
        Dim dtdetl As New DataTable()
        Dim dtPortalParams As New DataTable()
        Dim IsRenPrd As Boolean
        Dim PtdRenewDate As DateTime = Nothing
        Dim ReqDate As DateTime = Nothing
        Dim RenewDate As DateTime = Nothing
        Dim strSQL As String = ""
        Dim cf As New ClassDbFunctions
        IsRenPrd = False
        Try
            con.ConnectionString = appSettings.GetConnectionString
            con.Open()
            cmd.Connection = con
            strSQL = "SELECT NVL(HOC_CREDITCARDEXPDT,'N') HOC_CREDITCARDEXPDT FROM HOSPITAL "
            cmd.CommandText = strSQL
            Dim obj As Object = cmd.ExecuteScalar
            con.Close()
            ' The Object result is converted to String by the declared return type.
            Return obj
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Looks up the BL_CODE assigned to a counter code after trimming it. An unknown code makes
    ''' ExecuteScalar return Nothing.
    ''' </summary>
    Public Function GetBlCodeofCounter(ByVal cCounterCode As String) As String
        Dim appSettings As New AppSettings()
        Dim con As New OleDbConnection()
        Dim cmd As New OleDbCommand()
        Dim dtdetl As New DataTable()
        Dim dtPortalParams As New DataTable()
        Dim strSQL As String = ""
        Dim cf As New ClassDbFunctions
        Try
            con.ConnectionString = appSettings.GetConnectionString
            con.Open()
            cmd.Connection = con
            strSQL = "SELECT BL_CODE FROM OPCOUNTER WHERE CN_CODE=? "
            ' A null cCounterCode makes Trim throw, so the Catch logs the error and the method
            ' returns Nothing.
            cmd.Parameters.AddWithValue("?", cCounterCode.Trim)
            cmd.CommandText = strSQL
            Dim obj As Object = cmd.ExecuteScalar
            con.Close()
            Return obj
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Reports 'Y' when a receipt's net amount has been fully refunded and 'N' otherwise. For
    ''' example, net 500 with refund 500 gives 0 and 'Y', while refund 200 gives 300 and 'N'. If
    ''' either amount is null, the comparison is not true, so the result is 'N'.
    ''' </summary>
    Public Function GetRefundStatus(ByVal RpcSlno As String) As String
        Dim appSettings As New AppSettings()
        Dim con As New OleDbConnection()
        Dim cmd As New OleDbCommand()
        Dim dtdetl As New DataTable()
        Dim dtPortalParams As New DataTable()
        Dim strSQL As String = ""
        Dim cf As New ClassDbFunctions
        Try
            con.ConnectionString = appSettings.GetConnectionString
            con.Open()
            cmd.Connection = con
            strSQL = "SELECT (CASE WHEN (RPN_NETAMT-RPN_REFUND)=0 THEN  'Y' ELSE 'N' END) REFUNDSTAT FROM RECEIPTMAST WHERE RPC_SLNO=? "
            ' As with the counter code, a null serial number makes Trim throw, and the method
            ' returns Nothing after logging.
            cmd.Parameters.AddWithValue("?", RpcSlno.Trim)
            cmd.CommandText = strSQL
            Dim obj As Object = cmd.ExecuteScalar
            con.Close()
            Return obj
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Loads the detail lines of one receipt joined to their descriptions, ordered by RPC_CNT. The
    ''' TYP, FEE and PDC_DESC aliases match the names in the GetFeesForPatient table, and net amount
    ''' and discount are added. Lines whose PD_CODE has no description are left out by the inner
    ''' join.
    ''' </summary>
    Public Function GetReceiptData(ByVal RpcSlno As String) As DataTable
        Dim appSettings As New AppSettings()
        Dim con As New OleDbConnection()
        Dim cmd As New OleDbCommand()
        Dim dtdetl As New DataTable()
        Dim dtPortalParams As New DataTable()
        Dim IsRenPrd As Boolean
        Dim PtdRenewDate As DateTime = Nothing
        Dim ReqDate As DateTime = Nothing
        Dim RenewDate As DateTime = Nothing
        Dim strSQL As String = ""
        Dim cf As New ClassDbFunctions
        IsRenPrd = False
        Try
            con.ConnectionString = appSettings.GetConnectionString
            con.Open()
            cmd.Connection = con
            strSQL = "SELECT RP_NO,RPC_CODE TYP,nvl(RPN_GROAMT,0) FEE,nvl(RPN_DISAMT,0) Discount,nvl(RPN_NETAMT,0) NETFEE,PDC_DESC,RECEIPTDETL.PD_CODE FROM RECEIPTDETL,PRODESCRIPTION WHERE RECEIPTDETL.PD_CODE= PRODESCRIPTION.PD_CODE AND RPC_SLNO=? ORDER BY RPC_CNT"
            ' A null serial number is sent as an empty string, which matches no receipt, so an
            ' empty table is returned.
            cmd.Parameters.AddWithValue("?", If(RpcSlno, ""))

            cmd.CommandText = strSQL
            Using dr2 As OleDbDataReader = cmd.ExecuteReader
                dtdetl.Load(dr2)
            End Using
            con.Close()
            Return dtdetl
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function


End Class
