' Reads surgery-related amounts (theater, operation and surgeon fees), lists a patient's insurance
' details and current inpatient admissions, and opens a direct-bill visit, all in Oracle SQL
' through OleDb. Every method follows the same pattern. It opens a fresh connection from the
' AppSettings connection string and builds the SQL text, adding each positional parameter right
' after its ? marker. It then executes the query and disposes the command and connection in
' Finally. The hospital code comes from the session key HoCode in the amount, fee and insurance
' lookups, and from an argument in GetSurgeryTypeAmt and DirectBill. On any exception a method
' passes its name, the message and the request URL to AppSettings.SaveTextToFile and returns a
' fallback instead of throwing.
Imports System.Data
Imports System.Data.OleDb
Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Configuration
Partial Public Class TheaterDAL


    ''' <summary>
    ''' This function returns the Rate Amount related to the given SurgeryType
    ''' </summary>
    ''' <param name="SrCode">SurgeryType's Code</param>
    ''' <param name="RcCode">SurgeryType's RcCode</param>
    ''' <param name="ScCode">Schemecode</param>
    ''' <returns>Returns the Rate Amount related to the given SurgeryType</returns>

    Public Function GetThatreAmount(ByVal SrCode As String, ByVal RcCode As String, ByVal ScCode As String) As Double
        Dim ObjAppSettings As New AppSettings
        Dim ObjOledbCommand As OleDbCommand
        Dim objOleDbConnection As New OleDbConnection
        Dim objDataReader As OleDbDataReader
        ObjOledbCommand = New OleDbCommand
        Dim Dt As New DataTable
        Dim strSQLstring As String = ""

        Try
            Dim TheaterAmount As Double = 0
            objOleDbConnection.ConnectionString = ObjAppSettings.GetConnectionString
            objOleDbConnection.Open()
            ObjOledbCommand.Connection = objOleDbConnection
            Dim StrClinicaluser As String = ObjAppSettings.GetClinicalUser

            ' A non-blank scheme code selects the scheme-aware query, where scheme-specific rates
            ' can override the base theater rate. A blank scheme code falls through to the plain
            ' theater/operation query in the Else branch.
            If ScCode.Trim.Length > 0 Then
                ' Per row, the DECODE chain picks the first usable rate. First, a scheme theater
                ' percentage applies to the scheme operation amount, or to the base operation
                ' amount if the scheme amount is 0. Next comes a scheme theater flat amount, then
                ' a base theater percentage on the same operation amount, and finally the base
                ' theater flat amount. Example: STS.SRN_PER 10, SOS.SRN_AMOUNT null, SO.SRN_AMOUNT
                ' 5000 gives 10 * 5000 * 0.01 = 500.
                strSQLstring = "  SELECT NVL( sum(DECODE (  "
                strSQLstring = strSQLstring & "          NVL (STS.SRN_PER, 0),  "
                strSQLstring = strSQLstring & "          0, DECODE (  "
                strSQLstring = strSQLstring & "                NVL (STS.SRN_AMOUNT, 0),  "
                strSQLstring = strSQLstring & "                0, DECODE (  "
                strSQLstring = strSQLstring & "                      NVL (ST.SRN_PER, 0),  "
                strSQLstring = strSQLstring & "                      0, NVL (ST.SRN_AMOUNT, 0),  "
                strSQLstring = strSQLstring & "                      DECODE (  "
                strSQLstring = strSQLstring & "                         NVL (SOS.SRN_AMOUNT, 0),  "
                strSQLstring = strSQLstring & "                         0, NVL ( (ST.SRN_PER * SO.SRN_AMOUNT * 0.01), 0),  "
                strSQLstring = strSQLstring & "                         NVL ( (ST.SRN_PER * SOS.SRN_AMOUNT * 0.01), 0))),  "
                strSQLstring = strSQLstring & "                NVL (STS.SRN_AMOUNT, 0)),  "
                strSQLstring = strSQLstring & "          DECODE (NVL (SOS.SRN_AMOUNT, 0),  "
                strSQLstring = strSQLstring & "                  0, NVL ( (STS.SRN_PER * SO.SRN_AMOUNT * 0.01), 0),  "
                strSQLstring = strSQLstring & "                  NVL ( (STS.SRN_PER * SOS.SRN_AMOUNT * 0.01), 0)))),0)  "
                strSQLstring = strSQLstring & "          AMOUNT  "
                strSQLstring = strSQLstring & "  FROM SURTHEATER ST,  "
                strSQLstring = strSQLstring & "       SUROPERATION SO,  "
                strSQLstring = strSQLstring & "       SURTHEATERSCHEME STS,  "
                strSQLstring = strSQLstring & "       SUROPERATIONSCHEME SOS  "
                ' The (+) markers make both scheme tables optional. A surgery type with no scheme
                ' rows still yields its base SURTHEATER/SUROPERATION row, with the STS and SOS
                ' columns null, which the NVLs above turn into 0.
                strSQLstring = strSQLstring & " WHERE    SO.RC_CODE = SOS.RC_CODE(+)  "
                strSQLstring = strSQLstring & "       AND SO.SR_CODE = SOS.SR_CODE(+)  "
                strSQLstring = strSQLstring & "      AND ST.RC_CODE=STS.RC_CODE(+)  "
                strSQLstring = strSQLstring & "      AND ST.SR_CODE=STS.SR_CODE(+)  "
                strSQLstring = strSQLstring & "    AND SO.RC_CODE=ST.RC_CODE  "
                strSQLstring = strSQLstring & "    AND SO.SR_CODE=ST.SR_CODE  "
                ' OleDb binds parameters by position, not by name. Each AddWithValue must
                ' therefore follow the ? it fills, in the same order, and the @ names are only
                ' labels.
                strSQLstring = strSQLstring & "        AND  SO.SR_CODE = ?  "
                ObjOledbCommand.Parameters.AddWithValue("@SrCode", SrCode.Trim)
                strSQLstring = strSQLstring & " AND SO.RC_CODE =   ?  "
                ObjOledbCommand.Parameters.AddWithValue("@RcCode", RcCode.Trim)
                ' The SC_CODE conditions also carry (+), so the scheme filter is part of the outer
                ' join. A scheme with no matching row leaves nulls instead of removing the base
                ' row.
                strSQLstring = strSQLstring & " AND SOS.SC_CODE(+) = ?  "
                ObjOledbCommand.Parameters.AddWithValue("@ScCode1", ScCode.Trim)
                strSQLstring = strSQLstring & " AND STS.SC_CODE(+) = ?  "
                ObjOledbCommand.Parameters.AddWithValue("@ScCode2", ScCode.Trim)
                strSQLstring = strSQLstring & " AND ST.SRC_MHCODE = ? "
                ' Concatenating with "" turns a missing session value into an empty string instead
                ' of raising an exception.
                ObjOledbCommand.Parameters.AddWithValue("@HoCode", HttpContext.Current.Session("HoCode") & "")


            Else

                ' Without a scheme, a non-zero theater percentage is applied to the operation
                ' amount; otherwise the theater flat amount is used. Example: SRN_PER 20 and
                ' operation amount 3000 give 600; SRN_PER null and theater amount 750 give 750.
                strSQLstring = "          SELECT nvl(SUM (  "
                strSQLstring = strSQLstring & "                  DECODE (NVL (SRN_PER, 0),  "
                strSQLstring = strSQLstring & "                          0, NVL (SURTHEATER.SRN_AMOUNT, 0),  "
                strSQLstring = strSQLstring & "                          (SUROPERATION.SRN_AMOUNT * SRN_PER * .01))),0)  "
                strSQLstring = strSQLstring & "                  AMOUNT  "
                strSQLstring = strSQLstring & "          FROM SURTHEATER, SUROPERATION  "
                strSQLstring = strSQLstring & "         WHERE     SURTHEATER.SR_CODE = SUROPERATION.SR_CODE  "
                strSQLstring = strSQLstring & "       and  SURTHEATER.RC_CODE =SUROPERATION.RC_CODE  "
                strSQLstring = strSQLstring & "               AND SURTHEATER.SR_CODE = ?  "
                ObjOledbCommand.Parameters.AddWithValue("@SrCode", SrCode.Trim)
                strSQLstring = strSQLstring & "               AND SURTHEATER.RC_CODE = ?  "
                ObjOledbCommand.Parameters.AddWithValue("@RcCode", RcCode.Trim)
                strSQLstring = strSQLstring & " AND SURTHEATER.SRC_MHCODE = ? "
                ObjOledbCommand.Parameters.AddWithValue("@HoCode", HttpContext.Current.Session("HoCode") & "")

            End If


            ObjOledbCommand.CommandText = strSQLstring
            ' SUM over no matching rows yields null, and the outer NVL turns that into 0. The
            ' scalar therefore always holds a number, which is implicitly converted to Double.
            TheaterAmount = (ObjOledbCommand.ExecuteScalar)
            objOleDbConnection.Close()
            Return TheaterAmount
        Catch ex As Exception
            ObjAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Nothing converted to the Double return type is 0, so a logged failure returns the
            ' same value as a zero amount.
            Return Nothing
        Finally
            ObjOledbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' This function returns the insurance details of the patient
    ''' </summary>
    ''' <param name="ptno">PatientNumber</param>
    ''' <returns>Datatable containing insurance details</returns>
    Public Function GetInsurancePatient(ByVal ptno As String, Optional ByVal OPIP As String = "", _
                                        Optional ByVal slno As String = "") As DataTable

        Dim ObjAppSettings As New AppSettings
        Dim ObjOledbCommand As OleDbCommand
        Dim objOleDbConnection As New OleDbConnection
        ObjOledbCommand = New OleDbCommand
        Dim Dt As New DataTable
        Dim strSQLstring As String = ""

        Try
            Dim strClinicalUserInit As String = ""
            objOleDbConnection.ConnectionString = ObjAppSettings.GetConnectionString
            objOleDbConnection.Open()
            ObjOledbCommand.Connection = objOleDbConnection
            Dim StrClinicaluser As String = ObjAppSettings.GetClinicalUser
            ' This first query runs before any parameters are added, so the command holds none
            ' yet. Convert.ToString turns a null or DBNull result into "", and only the exact
            ' value "Y" enables the hospital filter further down.
            strSQLstring = "Select Hoc_Centralhospital From Hospital"
            ObjOledbCommand.CommandText = strSQLstring
            Dim objtotal As Object = Convert.ToString(ObjOledbCommand.ExecuteScalar)
            ' A missing "Multi" app setting is treated as "N", the single-hospital layout. Any
            ' other value takes the Else branch.
            Dim Issinglemultimhcode As String = ConfigurationManager.AppSettings("Multi")
            If IsNothing(Issinglemultimhcode) = True Then Issinglemultimhcode = "N"
            If Issinglemultimhcode = "N" Then
                ' In single mode, Tpamaster is outer-joined. Insurance rows without a TPA still
                ' come back, with a null Tpaname.
                strSQLstring = "Select Patinsurance.Ins_Slno,Patinsurance.Pt_No,Patinsurance.Ptc_Mhcode,"
                strSQLstring = strSQLstring & "Tpa_Name Tpaname,Insurancemaster.Inc_Desc Inscompany, "
                strSQLstring = strSQLstring & "Poc_Name Policyname,Ins_Policyno,To_Char(Patinsurance.Ind_Pto,'dd/MM/yyyy') Ind_Pto "
                strSQLstring = strSQLstring & "From Patinsurance,Policymaster,Insurancemaster,Tpamaster "
                ' OPIP "OP" adds Visitmast, filtered on the visit serial. Any other value,
                ' including the default "", adds Ipadmiss and matches slno against Ip_No instead.
                If OPIP = "OP" Then
                    strSQLstring = strSQLstring & ",Visitmast "
                    strSQLstring = strSQLstring & "Where Patinsurance.Pt_No = ? "
                    ObjOledbCommand.Parameters.AddWithValue("@PtNo", ptno.Trim)
                    strSQLstring = strSQLstring & "And Visitmast.Vsc_Slno = ? "
                    ObjOledbCommand.Parameters.AddWithValue("@Slno", slno.Trim)
                Else
                    strSQLstring = strSQLstring & ",Ipadmiss "
                    strSQLstring = strSQLstring & "Where Patinsurance.Pt_No = ? "
                    ObjOledbCommand.Parameters.AddWithValue("@PtNo", ptno.Trim)
                    strSQLstring = strSQLstring & "And Ipadmiss.Ip_No = ? "
                    ObjOledbCommand.Parameters.AddWithValue("@Slno", slno.Trim)
                End If
                strSQLstring = strSQLstring & "And Patinsurance.In_Code = Policymaster.In_Code "
                strSQLstring = strSQLstring & "And Patinsurance.Po_Code = Policymaster.Po_Code "
                strSQLstring = strSQLstring & "And Patinsurance.In_Code = Insurancemaster.In_Code "
                strSQLstring = strSQLstring & "And Patinsurance.Tp_Code = Tpamaster.Tp_Code(+) "
                ' The two hospital-code parameters are added after PtNo and Slno because their ?
                ' markers come later in the text. Without the "Y" flag, rows from every hospital
                ' are returned.
                If objtotal = "Y" Then
                    strSQLstring = strSQLstring & "And Patinsurance.Ptc_Mhcode = ? "
                    ObjOledbCommand.Parameters.AddWithValue("@HoCode1", HttpContext.Current.Session("Hocode").ToString.Trim)
                    strSQLstring = strSQLstring & "And Policymaster.Mh_Code = ? "
                    ObjOledbCommand.Parameters.AddWithValue("@HoCode2", HttpContext.Current.Session("Hocode").ToString.Trim)
                End If
            Else
                ' In multi mode the result is a UNION ALL of two halves. The first half covers
                ' insurance rows without a TPA; it returns a literal '' Tpaname and skips
                ' Tpamaster. The second half covers rows with a TPA and requires
                ' Policymaster.Tp_Code to match as well.
                strSQLstring = "Select Patinsurance.Ins_Slno,Patinsurance.Pt_No,Patinsurance.Ptc_Mhcode,"
                strSQLstring = strSQLstring & "'' Tpaname,Insurancemaster.Inc_Desc Inscompany, "
                strSQLstring = strSQLstring & "Poc_Name Policyname,Ins_Policyno,To_Char(Patinsurance.Ind_Pto,'dd/MM/yyyy') Ind_Pto "
                strSQLstring = strSQLstring & "From Patinsurance,Policymaster,Insurancemaster "
                If OPIP = "OP" Then
                    strSQLstring = strSQLstring & ",Visitmast "
                    strSQLstring = strSQLstring & "Where Patinsurance.Pt_No = ? "
                    ObjOledbCommand.Parameters.AddWithValue("@PtNo1", ptno.Trim)
                    strSQLstring = strSQLstring & "And Visitmast.Vsc_Slno = ? "
                    ObjOledbCommand.Parameters.AddWithValue("@Slno1", slno.Trim)
                Else
                    strSQLstring = strSQLstring & ",Ipadmiss "
                    strSQLstring = strSQLstring & "Where Patinsurance.Pt_No = ? "
                    ObjOledbCommand.Parameters.AddWithValue("@PtNo1", ptno.Trim)
                    strSQLstring = strSQLstring & "And Ipadmiss.Ip_No = ? "
                    ObjOledbCommand.Parameters.AddWithValue("@Slno1", slno.Trim)
                End If
                strSQLstring = strSQLstring & "And Patinsurance.In_Code = Insurancemaster.In_Code "
                strSQLstring = strSQLstring & "And Patinsurance.Po_Code = Policymaster.Po_Code "
                strSQLstring = strSQLstring & "And Patinsurance.In_Code = Policymaster.In_Code "
                ' Unlike single mode, both halves always filter on the session hospital code,
                ' whatever the central-hospital flag says.
                strSQLstring = strSQLstring & "And Patinsurance.Ptc_Mhcode = ? "
                ObjOledbCommand.Parameters.AddWithValue("@HoCode1", HttpContext.Current.Session("Hocode").ToString.Trim)
                strSQLstring = strSQLstring & "And Policymaster.Mh_Code = ? "
                ObjOledbCommand.Parameters.AddWithValue("@HoCode2", HttpContext.Current.Session("Hocode").ToString.Trim)
                ' The Tp_Code Is Null / Is Not Null pair keeps the two halves disjoint, so no
                ' Patinsurance row is produced by both.
                strSQLstring = strSQLstring & "And Patinsurance.Tp_Code Is Null "
                strSQLstring = strSQLstring & "Union All "
                strSQLstring = strSQLstring & "Select Patinsurance.Ins_Slno,Patinsurance.Pt_No,Patinsurance.Ptc_Mhcode,"
                strSQLstring = strSQLstring & "Tpa_Name Tpaname,Insurancemaster.Inc_Desc Inscompany, "
                strSQLstring = strSQLstring & "Poc_Name Policyname,Ins_Policyno,To_Char(Patinsurance.Ind_Pto,'dd/MM/yyyy') Ind_Pto "
                strSQLstring = strSQLstring & "From Patinsurance,Insurancemaster,Policymaster,Tpamaster "
                If OPIP = "OP" Then
                    strSQLstring = strSQLstring & ",Visitmast "
                    strSQLstring = strSQLstring & "Where Patinsurance.Pt_No = ? "
                    ' The second half's parameters continue the same positional sequence: PtNo1,
                    ' Slno1, HoCode1, HoCode2, then PtNo2, Slno2, HoCode3, HoCode4, matching the
                    ' order of the ? markers.
                    ObjOledbCommand.Parameters.AddWithValue("@PtNo2", ptno.Trim)
                    strSQLstring = strSQLstring & "And Visitmast.Vsc_Slno = ? "
                    ObjOledbCommand.Parameters.AddWithValue("@Slno2", slno.Trim)
                Else
                    strSQLstring = strSQLstring & ",Ipadmiss "
                    strSQLstring = strSQLstring & "Where Patinsurance.Pt_No = ? "
                    ObjOledbCommand.Parameters.AddWithValue("@PtNo2", ptno.Trim)
                    strSQLstring = strSQLstring & "And Ipadmiss.Ip_No = ? "
                    ObjOledbCommand.Parameters.AddWithValue("@Slno2", slno.Trim)
                End If
                strSQLstring = strSQLstring & "And Patinsurance.In_Code = Insurancemaster.In_Code "
                strSQLstring = strSQLstring & "And Patinsurance.Po_Code = Policymaster.Po_Code "
                strSQLstring = strSQLstring & "And Patinsurance.Tp_Code = Policymaster.Tp_Code "
                strSQLstring = strSQLstring & "And Patinsurance.Tp_Code = Tpamaster.Tp_Code "
                strSQLstring = strSQLstring & "And Patinsurance.Tp_Code Is Not Null "
                strSQLstring = strSQLstring & "And Patinsurance.Ptc_Mhcode = ? "
                ObjOledbCommand.Parameters.AddWithValue("@HoCode3", HttpContext.Current.Session("Hocode").ToString.Trim)
                strSQLstring = strSQLstring & "And Policymaster.Mh_Code = ? "
                ObjOledbCommand.Parameters.AddWithValue("@HoCode4", HttpContext.Current.Session("Hocode").ToString.Trim)

            End If
            ObjOledbCommand.CommandText = strSQLstring
            ' The reader is consumed fully by Load and closed by Using before the connection is
            ' closed on the next lines.
            Using objDataReader As OleDbDataReader = ObjOledbCommand.ExecuteReader
                Dt.Load(objDataReader)
            End Using
            objOleDbConnection.Close()
            Return Dt
        Catch ex As Exception
            ObjAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ObjOledbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Function returns theater cost for a surgery type, based on whether there is an indeninity or not according to scheme
    ''' </summary>
    ''' <param name="SR_CODE">Surgery Type code</param>
    ''' <param name="RC_CODE">RcCode </param>
    ''' <param name="SC_CODE">Schemecode</param>
    ''' <returns>TheaterCost</returns>
    Public Function GetSurgeryTypeAmt(Optional ByVal SR_CODE As String = "", Optional ByVal RC_CODE As String = "", Optional ByVal SC_CODE As String = "", Optional ByVal MHCode As String = "", Optional ByVal ipoptype As String = "") As Object
        Dim dataTableGridData As New DataTable
        Dim ObjAppSettings As New AppSettings
        Dim ObjOledbCommand As New OleDbCommand
        Dim objOleDbConnection As New OleDbConnection
        Dim strSQLstring As String = ""

        Try
            objOleDbConnection.ConnectionString = ObjAppSettings.GetConnectionString
            objOleDbConnection.Open()
            ObjOledbCommand.Connection = objOleDbConnection


            ' ipoptype "IP" reads the inpatient tables. Anything else, including the default "",
            ' reads the outpatient OP tables.
            If ipoptype = "IP" Then
                ' In VB a Nothing string equals "", so both a missing and an empty scheme code
                ' take the base-rate query.
                If SC_CODE = "" Then
                    strSQLstring = "SELECT SUROPERATION.SRN_AMOUNT "
                    strSQLstring = strSQLstring & " FROM SUROPERATION "
                    strSQLstring = strSQLstring & " WHERE SR_CODE =?"
                    ObjOledbCommand.Parameters.AddWithValue("@SrCode", SR_CODE.Trim)
                    strSQLstring = strSQLstring & "  AND RC_CODE   =?"
                    ObjOledbCommand.Parameters.AddWithValue("@RcCode", RC_CODE.Trim)
                    strSQLstring = strSQLstring & "   AND SRC_MHCODE=?"
                    ObjOledbCommand.Parameters.AddWithValue("@MhCode", MHCode.Trim)

                Else
                    ' The scheme branch passes the codes through If(x, "") without trimming,
                    ' unlike the base branch. Surrounding spaces reach the query as they are.
                    strSQLstring = "SELECT SUROPERATIONSCHEME.SRN_AMOUNT "
                    strSQLstring = strSQLstring & " FROM SUROPERATIONSCHEME "
                    strSQLstring = strSQLstring & "  WHERE SC_CODE=?"
                    ObjOledbCommand.Parameters.AddWithValue("@ScCode", If(SC_CODE, ""))
                    strSQLstring = strSQLstring & " AND SR_CODE  =?"
                    ObjOledbCommand.Parameters.AddWithValue("@SrCode", If(SR_CODE, ""))
                    strSQLstring = strSQLstring & " AND RC_CODE  =?"
                    ObjOledbCommand.Parameters.AddWithValue("@RcCode", If(RC_CODE, ""))
                    strSQLstring = strSQLstring & "   AND SRC_MHCODE=?"
                    ObjOledbCommand.Parameters.AddWithValue("@MhCode", MHCode.Trim)

                End If
            Else
                ' The outpatient tables are filtered only on SR_CODE and the hospital code, so
                ' RC_CODE has no effect on this path.
                If SC_CODE = "" Then
                    strSQLstring = "SELECT OPSUROPERATION.SRN_AMOUNT "
                    strSQLstring = strSQLstring & " FROM OPSUROPERATION "
                    strSQLstring = strSQLstring & " WHERE SR_CODE =?"
                    ObjOledbCommand.Parameters.AddWithValue("@SrCode", SR_CODE.Trim)
                    strSQLstring = strSQLstring & "   AND OSC_MHCODE=?"
                    ObjOledbCommand.Parameters.AddWithValue("@MhCode", MHCode.Trim)

                Else
                    strSQLstring = "SELECT OPSUROPERATIONSCHEME.SRN_AMOUNT "
                    strSQLstring = strSQLstring & " FROM OPSUROPERATIONSCHEME "
                    strSQLstring = strSQLstring & "  WHERE SC_CODE=?"
                    ObjOledbCommand.Parameters.AddWithValue("@ScCode", If(SC_CODE, ""))
                    strSQLstring = strSQLstring & " AND SR_CODE  =?"
                    ObjOledbCommand.Parameters.AddWithValue("@SrCode", If(SR_CODE, ""))
                    strSQLstring = strSQLstring & "   AND OSC_MHCODE=?"
                    ObjOledbCommand.Parameters.AddWithValue("@MhCode", MHCode.Trim)

                End If
            End If


            ObjOledbCommand.CommandText = strSQLstring
            ' The result is a DataTable of SRN_AMOUNT rows, which may be empty or hold several
            ' rows. There is no explicit Close; Dispose in Finally releases the connection.
            Using objDataReader As OleDbDataReader = ObjOledbCommand.ExecuteReader
                dataTableGridData.Load(objDataReader)
            End Using
            Return dataTableGridData

        Catch ex As Exception
            ObjAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ObjOledbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists admissions whose IPC_STATUS is set and whose room allocation is occupied by the
    ''' patient ('P'), with bed, admission date and display name, ordered by bdc_no. Both filters
    ''' are optional; with neither given, every matching admission is returned.
    ''' </summary>
    Public Function GetInPatientListDisch(Optional ByVal ptno As String = "", Optional ByVal ipno As String = "") As DataTable

        Dim ObjAppSettings As New AppSettings
        Dim ObjOledbCommand As New OleDbCommand
        Dim objOleDbConnection As New OleDbConnection
        Dim strSQLstring As String = ""
        Dim dtipnos As New DataTable

        Try
            objOleDbConnection.ConnectionString = ObjAppSettings.GetConnectionString
            objOleDbConnection.Open()
            ObjOledbCommand.Connection = objOleDbConnection

            strSQLstring = ""
            strSQLstring = strSQLstring & "  SELECT IPADMISS.IP_NO, IPADMISS.IPC_CURSTATUS,IPADMISS.DMC_SLNO,bed.RT_CODE,"
            strSQLstring = strSQLstring & "         IPADMISS.IPD_DATE,    "
            ' The salutation alias has its dots removed and is joined to the name, then INITCAP is
            ' applied. Example: alias "DR." and name "ABC" give "Dr. Abc". With no salutation row,
            ' Oracle treats the null as empty, giving ". Abc".
            strSQLstring = strSQLstring & "         IPADMISS.PT_NO pt_no,initcap(replace(SALUTATION.SAC_ALIAS,'.','') || '. ' || IPADMISS.PTC_PTNAME) PatientName,    "
            strSQLstring = strSQLstring & "          IPADMISS.INS_SLNO, "
            ' TRUNC drops the time part, so admissions on the same day compare equal in this
            ' column.
            strSQLstring = strSQLstring & "trunc(IPADMISS.IPD_DATE) TRUNCIPD_DATE "
            strSQLstring = strSQLstring & "    FROM IPADMISS,patient,           "
            strSQLstring = strSQLstring & "            doctor, "
            strSQLstring = strSQLstring & "            admnreason, "
            strSQLstring = strSQLstring & "            rmall, roommaster, "
            strSQLstring = strSQLstring & "            bed, nurstation,Salutation "
            ' Doctor, admission reason, room allocation, bed and nurse station are inner joins. An
            ' admission missing any of these links is left out of the list.
            strSQLstring = strSQLstring & "    where    patient.pt_no =ipadmiss.pt_no and         "
            strSQLstring = strSQLstring & "                ipadmiss.ip_no = rmall.ip_no and  "
            strSQLstring = strSQLstring & "            ipadmiss.do_code = doctor.do_code and "
            strSQLstring = strSQLstring & "            ipadmiss.rs_code = admnreason.rs_code and "
            strSQLstring = strSQLstring & "   IPADMISS.IPC_STATUS is not null AND"
            strSQLstring = strSQLstring & "            rmall.bd_code = bed.bd_code and "
            strSQLstring = strSQLstring & "            bed.ns_code = nurstation.ns_Code and "
            strSQLstring = strSQLstring & "            rmall.rmc_occupby = 'P' "
            ' Each optional filter adds its ? and its parameter together. Leaving one out keeps
            ' the remaining positional order intact.
            If ptno <> "" Then
                strSQLstring = strSQLstring & "   and ipadmiss.pt_no=?"
                ObjOledbCommand.Parameters.AddWithValue("@PtNo", ptno.Trim())
            End If
            If Not ipno = "" Then
                strSQLstring = strSQLstring & "    and ipadmiss.ip_no=?"
                ObjOledbCommand.Parameters.AddWithValue("@IpNo", ipno.Trim())
            End If
            ' These outer-join conditions are appended after the optional filters. All conditions
            ' are ANDed, so their position in the WHERE text does not change the result.
            strSQLstring = strSQLstring & "            and roommaster.RM_CODE(+)=BED.RM_CODE "
            strSQLstring = strSQLstring & "            and patient.SA_CODE=Salutation.sa_code(+) "
            strSQLstring = strSQLstring & " ORDER BY bdc_no"
            ObjOledbCommand.CommandText = strSQLstring
            Using objDataReader As OleDbDataReader = ObjOledbCommand.ExecuteReader
                dtipnos.Load(objDataReader)
            End Using
            Return dtipnos

        Catch ex As Exception
            ObjAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ObjOledbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Creates an outpatient visit for a direct bill. It generates a visit key, records the visit
    ''' against the patient, and attaches the doctor, committing both inserts as one transaction. It
    ''' returns the new key, or "" if anything failed.
    ''' </summary>
    Public Function DirectBill(ByVal ptno As String, ByVal docode As String, ByVal mhcode As String) As String

        Dim ObjAppSettings As New AppSettings
        Dim ObjOledbCommand As New OleDbCommand
        Dim objOleDbConnection As New OleDbConnection
        Dim ObjOledbtransaction As OleDbTransaction
        Dim strSQLstring As String = ""
        Dim Visitkey As String
        Dim i As Integer = 0
        strSQLstring = ""


        Try
            objOleDbConnection.ConnectionString = ObjAppSettings.GetConnectionString
            objOleDbConnection.Open()
            ObjOledbCommand.Connection = objOleDbConnection
            ' Both inserts run in one transaction on this connection. Either both the VISITKEY and
            ' VISIT_DOCTORS rows exist afterwards, or neither does.
            ObjOledbtransaction = objOleDbConnection.BeginTransaction
            ObjOledbCommand.Transaction = ObjOledbtransaction


            ' The key comes from the database function gen_visitkey, called with the current
            ' database time and the hospital code, and is read back through DUAL as a scalar.
            strSQLstring = "SELECT gen_visitkey(SYSDATE,?) from dual"
            ObjOledbCommand.Parameters.AddWithValue("@MhCode", If(mhcode, ""))
            ObjOledbCommand.CommandText = strSQLstring
            Visitkey = ObjOledbCommand.ExecuteScalar

            ' The same command object is reused for each statement. Clearing the parameters
            ' prevents leftovers from the previous statement from being bound to the new ?
            ' markers.
            ObjOledbCommand.Parameters.Clear()
            ' The visit is stored with the generated key, the database date and VSD_BILLGENERATED
            ' 'N'.
            strSQLstring = " INSERT INTO VISITKEY ( VSC_SLNO , VSD_DATE , PT_NO , VSD_BILLGENERATED,VSC_MHCODE)"
            strSQLstring = strSQLstring & " VALUES ( ? , SYSDATE ,  "
            ObjOledbCommand.Parameters.AddWithValue("@VisitKey", Visitkey.Trim)
            strSQLstring = strSQLstring & "? ,'N',?) "
            ObjOledbCommand.Parameters.AddWithValue("@PtNo", ptno.Trim)
            ObjOledbCommand.Parameters.AddWithValue("@MhCode", If(mhcode, ""))

            ObjOledbCommand.CommandText = strSQLstring
            ObjOledbCommand.ExecuteNonQuery()

            ObjOledbCommand.Parameters.Clear()
            ' The doctor row reuses the same key as VSC_SLNOUNIQ, which links it to the visit
            ' inserted above. Its bill status starts as 'N' with a fixed remark.
            strSQLstring = " INSERT INTO VISIT_DOCTORS ( VSC_SLNOUNIQ , DO_CODE , VSC_BILLSTATUS , REMARKS,DOC_MHCODE) "
            strSQLstring = strSQLstring & " VALUES ( ? , ? ,  "
            ObjOledbCommand.Parameters.AddWithValue("@VisitKey", Visitkey.Trim)
            ObjOledbCommand.Parameters.AddWithValue("@DoCode", docode.Trim)
            strSQLstring = strSQLstring & "'N' ,'DIRECT BILL OPTION FROM DIRECT SURGERY ENTRY',?) "
            ObjOledbCommand.Parameters.AddWithValue("@MhCode", If(mhcode, ""))

            ObjOledbCommand.CommandText = strSQLstring
            ObjOledbCommand.ExecuteNonQuery()
            ' The commit happens only after both inserts succeed, and the key is returned only
            ' after the commit.
            ObjOledbtransaction.Commit()
            objOleDbConnection.Close()
            Return Visitkey

        Catch ex As Exception
            ' The transaction variable is still Nothing if the failure came before
            ' BeginTransaction, hence the guard before Rollback.
            If ObjOledbtransaction IsNot Nothing Then ObjOledbtransaction.Rollback()
            ObjAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return ""
        Finally
            ObjOledbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Fucntion to retrieve the surgeon's fees for incentive type 
    ''' </summary>
    ''' <param name="srcode">Surgery code</param>
    ''' <param name="rccode">Cost Id / Sub Specialization</param>
    ''' <param name="IPOP">IP or OP pages</param>
    ''' <returns>Returns the fees as double</returns>

    Public Function GetSurgeonFeeForIncentiveType(Optional ByVal srcode As String = "", Optional ByVal rccode As String = "", Optional ByVal IPOP As String = "") As Double
        Dim ObjAppSettings As New AppSettings
        Dim ObjOledbCommand As OleDbCommand
        Dim objOleDbConnection As New OleDbConnection
        Dim objDataReader As OleDbDataReader
        ObjOledbCommand = New OleDbCommand
        Dim Dt As New DataTable
        Dim strSQLstring As String = ""
        Dim sqlstr As String = ""
        Try
            objOleDbConnection.ConnectionString = ObjAppSettings.GetConnectionString
            objOleDbConnection.Open()
            Dim SurgeonsFee As Double = 0
            ObjOledbCommand.Connection = objOleDbConnection

            ' The inpatient path ("I") needs both a surgery code and an RC code and reads
            ' SURGEONFEE. The outpatient path ("O") needs only the surgery code and reads
            ' OPSURGEONFEE.
            If Len(srcode) > 0 And Len(rccode) > 0 And IPOP = "I" Then
                ' The fee is the sum of the five surgeon roles, with each null column counted as
                ' 0. Example: chief 2000, first assistant 500 and the rest null give 2500.
                strSQLstring = "SELECT NVL(SRN_CHIEFAMOUNT,0) + NVL(SRN_1STASSTAMOUNT,0) + NVL(SRN_2NDASSTAMOUNT,0) + NVL(SRN_3RDASSTAMOUNT,0) + NVL(SRN_GUESTAMOUNT,0) SURGEONCHARGEFRMSETTINGS "
                strSQLstring = strSQLstring & "FROM SURGEONFEE "
                strSQLstring = strSQLstring & "WHERE SR_CODE=? "
                ObjOledbCommand.Parameters.AddWithValue("@SrCode", UCase(Trim(srcode)))
                strSQLstring = strSQLstring & "AND RC_CODE  =? "
                ObjOledbCommand.Parameters.AddWithValue("@RcCode", UCase(Trim(rccode)))
            ElseIf Len(srcode) > 0 And IPOP = "O" Then
                strSQLstring = "SELECT NVL(SRN_CHIEFAMOUNT,0) + NVL(SRN_1STASSTAMOUNT,0) + NVL(SRN_2NDASSTAMOUNT,0) + NVL(SRN_3RDASSTAMOUNT,0) + NVL(SRN_GUESTAMOUNT,0) SURGEONCHARGEFRMSETTINGS "
                strSQLstring = strSQLstring & "FROM OPSURGEONFEE "
                strSQLstring = strSQLstring & "WHERE SR_CODE=? "
                ObjOledbCommand.Parameters.AddWithValue("@SrCode", UCase(Trim(srcode)))
            End If
            ' The hospital filter is appended after whichever branch ran, so its parameter is
            ' always the last one bound.
            strSQLstring = strSQLstring & "AND SRC_MHCODE = ?"
            ObjOledbCommand.Parameters.AddWithValue("@HoCode", HttpContext.Current.Session("HoCode").ToString())

            ObjOledbCommand.CommandText = strSQLstring
            ' If no fee row matches, ExecuteScalar returns Nothing, which converts to 0 here. A
            ' matching row always yields a number because of the NVLs.
            SurgeonsFee = ObjOledbCommand.ExecuteScalar
            objOleDbConnection.Close()
            Return SurgeonsFee

        Catch ex As Exception
            ObjAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Nothing converted to the Double return type is 0, so a logged failure returns the
            ' same value as a missing fee.
            Return Nothing
        Finally
            ObjOledbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try
    End Function

End Class
