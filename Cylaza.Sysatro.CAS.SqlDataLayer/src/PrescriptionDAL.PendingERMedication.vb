' Data access for emergency-room prescribing. Two readers return ER medication and infusion orders
' that are either pending or completed, one reads drug-request quantities and marks for a visit,
' and two writers add a dosage frequency and a new-medicine request. Readers use
' System.Data.OracleClient with colon-named parameters. Writers use OleDb with positional ?
' markers inside a transaction. Each method first loads the class-level sClinicalUser from
' AppSettings, and the SQL prefixes that value to table names. On failure, readers log and return
' Nothing, SaveFrequency logs and rethrows, and SaveMedicineApprov returns False.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Core.Common
Imports Cylaza.Sysatro.CAS.Core.DTO
Imports System.Data.OracleClient
Imports System.Reflection


Partial Public Class PrescriptionDAL



#Region "NEWLY ADDED FUNCTIONS"
    ''' <summary>
    ''' Returns ER medicine orders reshaped into a string-typed table. type "Y" (trimmed, any case)
    ''' selects orders still missing a giver or a checker, and any other value selects orders that
    ''' have both. Each non-empty optional argument adds one equality filter, so calling with no
    ''' arguments reads every pending order in the table.
    ''' </summary>
    Public Function LoadPendingERSTATMedication(Optional ByVal OpnKey As String = "", Optional ByVal type As String = "Y", Optional ByVal PtNo As String = "", Optional ByVal VstNo As String = "") As DataTable
        Dim oAppSett As New AppSettings
        Dim oOracleConnection As OracleConnection = New OracleConnection()
        Dim oOracleCommand As OracleCommand = New OracleCommand()
        Dim dtMedication As New DataTable
        Dim dtResult As New DataTable
        Dim sSql As String = ""

        Dim Slno As Integer = 0
        Try

            ' Readers take their connection string from GetConnectionStringForFunc, while the
            ' OleDb writers below use GetConnectionString.
            oOracleConnection.ConnectionString = oAppSett.GetConnectionStringForFunc()
            oOracleConnection.Open()
            sClinicalUser = oAppSett.GetClinicalUser()

            oOracleCommand.Connection = oOracleConnection


            sSql = "   SELECT A.VSN_ORDER SLNO, "
            sSql = sSql & "         A.VSN_QTY DOSAGE, "
            sSql = sSql & "         A.MR_CODE ROUTECODE, "
            sSql = sSql & "         D.MR_DESC ROUTE,  "
            sSql = sSql & "         A.REMARKS REMARKS, "
            sSql = sSql & "        to_char( A.EDT_DATE,'dd/mm/yyyy hh24:mi') as Time, "
            sSql = sSql & "         A.VSC_SLNO, "
            ' Oracle treats NULL as empty in ||, so a null brand still gives a name. For example,
            ' 'Paracetamol' with no brand becomes 'Paracetamol ()'.
            sSql = sSql & "         A.VSC_MEDICINE || ' (' || A.BRAND_NAME || ')' FULLMEDICINENAME, "
            sSql = sSql & "         A.ORDERBY, "
            sSql = sSql & "      G.DOC_NAME OrderedDRName,"
            sSql = sSql & "         A.CHECKEDBY, "
            sSql = sSql & "         A.GIVENBY, "
            sSql = sSql & "         TO_CHAR(A.GIVENTIME,'dd/mm/yyyy hh24:mi') AS GIVENTIME,TO_CHAR(A.EMD_DATE,'dd/mm/yyyy') As OrderDate, TO_CHAR(A.EMD_TIME,'hh24:mi') As OrderTime, A.MH_CODE Mhcode "
            sSql = sSql & "    FROM " & sClinicalUser & "ERMEDICINE A,MEDROUTE D,DOCTOR G "
            ' Only the exact letter Y after trimming and upper-casing means pending. " y " counts
            ' as pending, while "N", "" or "Yes" all select completed orders.
            If type.Trim.ToUpper = "Y" Then
                sSql = sSql & "   WHERE (A.GIVENBY is null OR A.CHECKEDBY is null) "
            Else
                sSql = sSql & "   WHERE  (A.GIVENBY  is not null AND A.CHECKEDBY is not null) "
            End If

            ' OracleClient binds these by the :name markers, so the order in which filters are
            ' appended does not have to match the order of parameters.
            If OpnKey.Length > 0 Then
                sSql = sSql & "  AND  A.OPN_KEY =:OpnKey"
                oOracleCommand.Parameters.AddWithValue("OpnKey", OpnKey)
            End If
            If VstNo <> "" Then
                sSql = sSql & "     AND A.VSC_SLNO    =:VstNo"
                oOracleCommand.Parameters.AddWithValue("VstNo", VstNo)
            End If
            If PtNo <> "" Then
                sSql = sSql & "     AND A.PT_NO       =:PtNo"
                oOracleCommand.Parameters.AddWithValue("PtNo", PtNo)
            End If
            ' The (+) outer joins keep orders whose route or ordering doctor has no match, and
            ' those rows get null ROUTE or OrderedDRName.
            sSql = sSql & "   AND A.MR_CODE = D.MR_CODE(+)   "
            sSql = sSql & "     AND A.ORDERBY = G.DO_CODE(+) "
            sSql = sSql & "ORDER BY A.OPN_KEY "

            oOracleCommand.CommandText = sSql

            ' The Using block closes the reader once Load has read all rows, before the connection
            ' is closed.
            Using oDataReader = oOracleCommand.ExecuteReader()
                dtMedication.Load(oDataReader)
            End Using
            ' Columns are added without a type, so every value copied in below is stored as a
            ' string. This includes the numeric Slno and Dosage.
            dtResult.Columns.Add("Slno")
            dtResult.Columns.Add("Dosage")
            dtResult.Columns.Add("Route")
            dtResult.Columns.Add("RouteCode")
            dtResult.Columns.Add("Remarks")
            dtResult.Columns.Add("VSC_SLNO")
            dtResult.Columns.Add("FullMedicineName")
            dtResult.Columns.Add("Saved")
            dtResult.Columns.Add("Removed")
            dtResult.Columns.Add("UserCode")
            dtResult.Columns.Add("ItemSlno")
            dtResult.Columns.Add("OrderBy")
            dtResult.Columns.Add("OrderedDRName")
            dtResult.Columns.Add("CheckedBy")
            dtResult.Columns.Add("GivenBy")
            dtResult.Columns.Add("GivenTime")
            dtResult.Columns.Add("OrderDate")
            dtResult.Columns.Add("OrderTime")
            dtResult.Columns.Add("Mhcode")
            For Each dr As DataRow In dtMedication.Rows
                Dim newRow As DataRow = dtResult.NewRow()
                ' Slno is renumbered 1, 2, 3… in the query's OPN_KEY order. The database's own
                ' VSN_ORDER is kept in ItemSlno.
                Slno = Slno + 1
                newRow("Slno") = Slno
                ' Val keeps only the leading number of the text. For example, "2.5 ml" gives 2.5
                ' and "ml" gives 0, while a null dosage becomes an empty string.
                If IsDBNull(dr("Dosage")) Then
                    newRow("Dosage") = ""
                Else
                    newRow("Dosage") = Val(dr("Dosage"))
                End If
                ' DataRow column lookup ignores case, so "Route" finds Oracle's upper-cased alias
                ' ROUTE.
                newRow("Route") = dr("Route")
                newRow("RouteCode") = dr("RouteCode")
                newRow("Remarks") = dr("Remarks")
                newRow("VSC_SLNO") = dr("VSC_SLNO")
                newRow("FullMedicineName") = dr("FullMedicineName")
                ' Every loaded row is marked as already saved and not removed. The UserCode column
                ' is not assigned here.
                newRow("Saved") = 1
                newRow("Removed") = 0
                newRow("ItemSlno") = dr("Slno")
                newRow("OrderBy") = dr("ORDERBY")
                newRow("OrderedDRName") = dr("OrderedDRName")
                newRow("CheckedBy") = dr("CHECKEDBY")
                newRow("GivenBy") = dr("GIVENBY")
                newRow("GivenTime") = dr("GIVENTIME")
                newRow("OrderDate") = dr("OrderDate")
                newRow("OrderTime") = dr("OrderTime")
                newRow("Mhcode") = dr("Mhcode")
                dtResult.Rows.Add(newRow)
            Next
            oOracleConnection.Close()
            Return dtResult

        Catch ex As Exception

            ' The log message reads HttpContext.Current.Request.RawUrl, so this path expects to
            ' run inside a web request.
            oAppSett.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & _
                MethodInfo.GetCurrentMethod().Name & " , Exception: " & _
                                     ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & _
                                     " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")


            ' Callers must check for Nothing, because an error yields no table rather than an
            ' empty one.
            Return Nothing
        Finally
            ' Finally disposes the command and connection on both the success path and the error
            ' path.
            oOracleCommand.Dispose()
            oOracleConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns ER fluid/infusion orders straight from the query, with no reshaping. type and the
    ''' optional filters work as in LoadPendingERSTATMedication, and results are further limited to
    ''' the session's hospital code.
    ''' </summary>
    Public Function LoadPendingERInfusion(Optional ByVal OpnKey As String = "", Optional ByVal type As String = "Y", Optional ByVal PtNo As String = "", Optional ByVal VstNo As String = "") As DataTable
        Dim oAppSett As New AppSettings
        Dim oOracleConnection As OracleConnection = New OracleConnection()
        Dim oOracleCommand As OracleCommand = New OracleCommand()
        Dim dt As New DataTable
        Dim dtResult As New DataTable
        Dim sSql As String = ""
        Dim Slno As Integer = 0
        Try

            oOracleConnection.ConnectionString = oAppSett.GetConnectionStringForFunc()
            oOracleConnection.Open()
            sClinicalUser = oAppSett.GetClinicalUser()

            oOracleCommand.Connection = oOracleConnection

            sSql = "    SELECT A.VSN_ORDER SLNO,  "
            sSql = sSql & "      A.OPN_KEY OpnKey,"
            sSql = sSql & "      A.VSC_SLNO,"
            sSql = sSql & "      A.PT_NO,"
            sSql = sSql & "      A.DO_CODE,"
            sSql = sSql & "      TO_CHAR(A.EFD_DATE,'dd/mm/yyyy') As OrderDate,"
            ' Infusion times use the 12-hour clock with AM/PM, unlike the 24-hour format in the
            ' STAT medication query.
            sSql = sSql & "      TO_CHAR(A.EFD_TIME,'hh12:mi AM') OrderTime,"
            sSql = sSql & "      A.FTN_CODE FluidCode,"
            sSql = sSql & "      F.FTC_DESC FluidName, "
            sSql = sSql & "      A.EFC_INFUSIONTIME InfTime,"

            sSql = sSql & "      A.FTC_ADDITIVES Additives,"
            sSql = sSql & "      A.EFN_QTY Qty,"
            sSql = sSql & "      A.EFC_ORDERBY OrderedDR,"
            sSql = sSql & "      G.DOC_NAME OrderedDRName,"


            sSql = sSql & "      TO_CHAR(A.EFD_INFUSIONSTARTTIME,'dd/mm/yyyy hh12:mi AM') StartTime,"
            sSql = sSql & "      TO_CHAR(A.EFD_INFUSIONENDTIME,'dd/mm/yyyy hh12:mi AM') EndTime,"
            sSql = sSql & "      A.EFC_REMARKS Remarks,"
            sSql = sSql & "      A.US_CODE UserCode,"
            sSql = sSql & "      U.USC_NAME UserName, "
            sSql = sSql & "      A.EFC_CHECKEDBY CheckedBy, "
            sSql = sSql & "      A.EFC_GIVENBY GivenBy,"
            sSql = sSql & "      A.MH_CODE MH_CODE,"
            ' Saved and Removed are constants produced by the query itself. The raw result
            ' therefore carries the same flags that the STAT method adds in code.
            sSql = sSql & "     '1' As Saved,"
            sSql = sSql & "     '0' As Removed"

            ' Fluid orders and the fluid-type table both take the sClinicalUser prefix, while
            ' USERS and DOCTOR are named without it.
            sSql = sSql & "    FROM " & sClinicalUser & "ERFLUIDMEDICINE A, "
            sSql = sSql & "         " & sClinicalUser & "FLUIDTYPEMAST F,  "
            sSql = sSql & "          USERS U , DOCTOR G "

            If type.Trim.ToUpper = "Y" Then
                sSql = sSql & "   WHERE (A.EFC_GIVENBY is null OR A.EFC_CHECKEDBY is null) "
            Else
                sSql = sSql & "   WHERE  (A.EFC_GIVENBY  is not null AND A.EFC_CHECKEDBY  is not null) "
            End If

            If OpnKey.Length > 0 Then
                sSql = sSql & "  AND  A.OPN_KEY =:OpnKey"
                oOracleCommand.Parameters.AddWithValue("OpnKey", OpnKey)
            End If
            If VstNo <> "" Then
                sSql = sSql & "        AND A.VSC_SLNO    =:VstNo"
                oOracleCommand.Parameters.AddWithValue("VstNo", VstNo)
            End If
            If PtNo <> "" Then
                sSql = sSql & "        AND A.PT_NO       =:PtNo"
                oOracleCommand.Parameters.AddWithValue("PtNo", PtNo)
            End If
            ' Outer joins keep orders that have no matching fluid type, user or doctor, leaving
            ' those name columns null.
            sSql = sSql & "         AND F.FTN_CODE (+) = A.FTN_CODE "
            sSql = sSql & "         AND A.US_CODE = U.US_CODE(+) "
            sSql = sSql & "         AND A.EFC_ORDERBY = G.DO_CODE(+) "
            ' A missing session HoCode binds an empty string, which Oracle treats as NULL, so no
            ' rows match.
            sSql = sSql & "        AND A.MH_CODE  =:HoCode "
            oOracleCommand.Parameters.AddWithValue("HoCode", If(CStr(HttpContext.Current.Session("HoCode")), ""))
            sSql = sSql & "ORDER BY A.OPN_KEY "


            oOracleCommand.CommandText = sSql

            Using oOracleDataReader = oOracleCommand.ExecuteReader()
                dt.Load(oOracleDataReader)
            End Using
            oOracleConnection.Close()
            ' The DataTable is returned as loaded, with the SQL aliases as its column names.
            Return dt

        Catch ex As Exception

            oAppSett.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & _
                MethodInfo.GetCurrentMethod().Name & " , Exception: " & _
                                     ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & _
                                     " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")


            Return Nothing
        Finally
            oOracleCommand.Dispose()
            oOracleConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reads drug-request detail lines for one patient, doctor and visit, limited to the session
    ''' hospital and the doctor's ER pharmacy. The optional CallFrom value restricts the results to
    ''' one request module.
    ''' </summary>
    Public Function GetBilledStatus(Optional ByVal visitno As String = "", Optional ByVal ptno As String = "", Optional ByVal docode As String = "", Optional ByVal CallFrom As String = "") As DataTable
        Dim oAppSett As New AppSettings
        Dim oOracleConnection As OracleConnection = New OracleConnection()
        Dim oOracleCommand As OracleCommand = New OracleCommand()
        Dim dt As New DataTable
        Dim result As New DataTable
        Dim sSql As String = ""
        Dim Slno As Integer = 0
        Try

            oOracleConnection.ConnectionString = oAppSett.GetConnectionStringForFunc()
            oOracleConnection.Open()
            sClinicalUser = oAppSett.GetClinicalUser()

            oOracleCommand.Connection = oOracleConnection
            Dim oSettingsDto As New DoctorSettingsDto
            Dim oSettingsDal As New SettingsDAL
            ' The pharmacy filter depends on the doctor's settings. An ERPharmacy of Nothing is
            ' bound as an empty string.
            oSettingsDto = oSettingsDal.GetDoctorSettings(docode)
            Dim strPharmacy As String = oSettingsDto.ERPharmacy

            ' NVL supplies defaults for unset detail values: mark 'N', sale and cancel quantities
            ' 0, and priority 'L'. Each header row A is joined to its detail rows B on DR_SLNO.
            sSql = " SELECT nvl(B.DRC_MARK,'N') DRC_MARK,nvl(B.DRN_SALEQTY,0) DRN_SALEQTY,nvl(B.DRN_CANCELQTY,0) DRN_CANCELQTY,Nvl(DRC_PRIORITY,'L') DRC_PRIORITY,B.IT_CODE IT_CODE FROM PATDRGREQMST A, PATDRGREQDET B "
            sSql = sSql & " where A.DR_SLNO=B.DR_SLNO and A.PT_NO=:PtNo and A.DO_CODE=:DoCode  AND A.VSC_SLNO =:VisitNo and A.DRC_MHCODE=:HoCode  and A.PH_CODE=:Pharmacy"
            ' If(x, "") turns a Nothing argument into an empty string before binding.
            oOracleCommand.Parameters.AddWithValue("PtNo", If(ptno, ""))
            oOracleCommand.Parameters.AddWithValue("DoCode", If(docode, ""))
            oOracleCommand.Parameters.AddWithValue("VisitNo", If(visitno, ""))
            oOracleCommand.Parameters.AddWithValue("HoCode", If(CStr(HttpContext.Current.Session("hoCode")), ""))
            oOracleCommand.Parameters.AddWithValue("Pharmacy", If(strPharmacy, ""))
            ' The module filter is added only when CallFrom is non-empty. With an empty CallFrom,
            ' requests from every module are returned.
            If CallFrom <> "" Then
                sSql = sSql & " AND A.DRC_MODULE=:CallFrom"
                oOracleCommand.Parameters.AddWithValue("CallFrom", CallFrom)
            End If

            oOracleCommand.CommandText = sSql

            Using oOracleDataReader = oOracleCommand.ExecuteReader()
                dt.Load(oOracleDataReader)
            End Using
            oOracleConnection.Close()
            Return dt

        Catch ex As Exception

            oAppSett.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & _
                MethodInfo.GetCurrentMethod().Name & " , Exception: " & _
                                     ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & _
                                     " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")


            Return Nothing
        Finally
            oOracleCommand.Dispose()
            oOracleConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Makes sure a dosage frequency exists and is linked to the doctor for consult type 'O', all
    ''' in one OleDb transaction. It reuses or creates the DOSAGEMAST row, then adds a DRDOSAGE link
    ''' if none exists, and returns the DS_CODE.
    ''' </summary>
    Public Function SaveFrequency(ByVal frequency As String, ByVal Docode As String, ByVal quantity As Integer) As Integer
        Dim OleDbConnection As OleDbConnection = New OleDbConnection()
        Dim oOleDbCommand As OleDbCommand = New OleDbCommand()
        Dim oAppSett As New AppSettings
        Dim oOleDbTransaction As OleDbTransaction
        Dim sSql As String = ""
        Dim dscode As Integer = 0
        Dim oDoctorDAL As DoctorDAL
        Dim dtDocInfo As DataTable
        Dim srvccode As String = ""
        Dim spccode As String = ""
        Dim rank As Integer = 0
        Dim drSlno As Long = 0
        oDoctorDAL = New DoctorDAL
        dtDocInfo = New DataTable
        srvccode = ""
        spccode = ""
        rank = 0
        Try
            sClinicalUser = oAppSett.GetClinicalUser()
            OleDbConnection.ConnectionString = oAppSett.GetConnectionString()
            OleDbConnection.Open()
            oOleDbCommand.Connection = OleDbConnection

            ' Every command below runs in this transaction, so the dosage row and the doctor link
            ' are committed together or rolled back together.
            oOleDbTransaction = OleDbConnection.BeginTransaction()
            oOleDbCommand.Transaction = oOleDbTransaction

            ' The alias is compared in upper case, so "bd" and "BD" both find a row stored as
            ' "BD".
            sSql = "SELECT DS_CODE FROM " & sClinicalUser & "DOSAGEMAST WHERE UPPER(DSC_ALIAS)=?"
            oOleDbCommand.CommandText = sSql
            oOleDbCommand.Parameters.AddWithValue("DSC_ALIAS", frequency.ToUpper)
            ' With no matching row, ExecuteScalar returns Nothing, which converts to 0 in the
            ' Integer. That 0 selects the insert branch.
            dscode = oOleDbCommand.ExecuteScalar()
            ' OleDb parameters are positional, so the list is cleared before the next command
            ' binds its own ? markers.
            oOleDbCommand.Parameters.Clear()
            If IsNothing(dscode) Or dscode = 0 Then
                ' A new code is one more than the current maximum, or 1 when the table is empty.
                sSql = "SELECT NVL(MAX(DS_CODE)+1,1) DSCODE FROM " & sClinicalUser & "DOSAGEMAST"
                oOleDbCommand.CommandText = sSql
                dscode = oOleDbCommand.ExecuteScalar()

                sSql = "SELECT NVL(MAX(RANK)+1,1) DRANK FROM " & sClinicalUser & "DOSAGEMAST"
                oOleDbCommand.CommandText = sSql
                rank = oOleDbCommand.ExecuteScalar()
                ' Ranks of more than four digits are capped. For example, a next rank of 10000
                ' becomes 9999.
                If rank.ToString.Length > 4 Then
                    rank = 9999
                End If

                ' The three ? markers bind in order to DSC_DESC, DSC_ALIAS and US_CODE. The code,
                ' quantity and rank are written into the SQL text, and the new row gets status
                ' 'Y'.
                sSql = "INSERT INTO " & sClinicalUser & " DOSAGEMAST (DS_CODE,DSC_DESC,DSC_ALIAS,DSC_STATUS,US_CODE"
                sSql = sSql & "  ,QTY,RANK,DSD_EDDATE)"
                sSql = sSql & " VALUES("
                sSql = sSql & " " & dscode & ",?,?,"
                sSql = sSql & "'Y',? ," & quantity & "," & rank & ",SYSDATE"
                sSql = sSql & ")"
                oOleDbCommand.CommandText = sSql
                ' Both description and alias store the frequency as passed, not upper-cased.
                oOleDbCommand.Parameters.AddWithValue("DSC_DESC", frequency)
                oOleDbCommand.Parameters.AddWithValue("DSC_ALIAS", frequency)
                oOleDbCommand.Parameters.AddWithValue("US_CODE", If(CStr(HttpContext.Current.Session("USERCODE")), ""))
                oOleDbCommand.ExecuteNonQuery()
                oOleDbCommand.Parameters.Clear()
            Else
                ' An existing frequency is set back to status 'Y' and its quantity is overwritten
                ' with the new value.
                sSql = "update " & sClinicalUser & "DOSAGEMAST set DSC_STATUS='Y',QTY=" & quantity & " WHERE ds_code='" & dscode & "'"
                oOleDbCommand.CommandText = sSql
                oOleDbCommand.ExecuteNonQuery()
            End If
            ' A count of 0 means this doctor has no 'O' link for the dosage yet. That decides
            ' whether the insert below runs.
            sSql = "select count(ds_code) from " & sClinicalUser & "DRDOSAGE where ds_code='" & dscode & "' and do_code=? and CONSULT_TYPE='O'"
            oOleDbCommand.CommandText = sSql
            oOleDbCommand.Parameters.AddWithValue("DO_CODE", If(Docode, ""))
            drSlno = oOleDbCommand.ExecuteScalar()
            oOleDbCommand.Parameters.Clear()
            If drSlno = 0 Then
                ' Department and specialty codes come from the doctor's first info row and stay
                ' empty when missing or null.
                dtDocInfo = oDoctorDAL.GetDoctorInfoList(Docode, "")
                If dtDocInfo IsNot Nothing AndAlso dtDocInfo.Rows.Count > 0 Then
                    If Not (IsDBNull(dtDocInfo.Rows(0)("Dp_Code"))) Then srvccode = dtDocInfo.Rows(0)("Dp_Code")
                    If Not (IsDBNull(dtDocInfo.Rows(0)("Sp_Code"))) Then spccode = dtDocInfo.Rows(0)("Sp_Code")
                End If
                ' The link rank follows the same max-plus-one rule and the same 9999 cap as the
                ' dosage rank.
                sSql = "SELECT NVL(MAX(DR_RANK)+1,1) DRANK FROM " & sClinicalUser & "DRDOSAGE"
                oOleDbCommand.CommandText = sSql
                rank = oOleDbCommand.ExecuteScalar()
                If rank.ToString.Length > 4 Then
                    rank = 9999
                End If


                sSql = "INSERT INTO " & sClinicalUser & " DRDOSAGE (DS_CODE,"
                sSql = sSql & " DP_CODE,"
                sSql = sSql & " SP_CODE,"
                sSql = sSql & " DO_CODE,"
                sSql = sSql & " DR_RANK,"
                sSql = sSql & " DDC_MHCODE,"
                sSql = sSql & "CONSULT_TYPE)"
                sSql = sSql & " VALUES( "
                ' The ? markers bind in order to DP_CODE, SP_CODE, DO_CODE and DDC_MHCODE. The
                ' parameters must be added in that order.
                sSql = sSql & dscode & ",?,?,?,"
                sSql = sSql & " " & rank & ",?,'O'"
                sSql = sSql & ")"
                oOleDbCommand.CommandText = sSql
                oOleDbCommand.Parameters.AddWithValue("DP_CODE", If(srvccode, ""))
                oOleDbCommand.Parameters.AddWithValue("SP_CODE", If(spccode, ""))
                oOleDbCommand.Parameters.AddWithValue("DO_CODE", If(Docode, ""))
                oOleDbCommand.Parameters.AddWithValue("DDC_MHCODE", If(CStr(HttpContext.Current.Session("HOCODE")), ""))
                oOleDbCommand.ExecuteNonQuery()
                oOleDbCommand.Parameters.Clear()
            End If
            ' Commit happens only after both the dosage step and the link step succeed. The
            ' returned code is either the existing code or the new one.
            oOleDbTransaction.Commit()
            Return dscode

        Catch ex As Exception

            ' Any failure undoes both the dosage change and the link insert before the error is
            ' logged.
            If oOleDbTransaction IsNot Nothing Then oOleDbTransaction.Rollback()

            oAppSett.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & _
                MethodInfo.GetCurrentMethod().Name & " , Exception: " & _
                                        ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                                       MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")


            ' Unlike the readers, this method surfaces the failure by throwing, with the original
            ' exception as InnerException.
            Throw New Exception("Failed to Save Frequency.", ex)
        Finally
            oOleDbCommand.Dispose()
            OleDbConnection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Records a request for a new medicine as one NEWMEDREQUEST row with the next serial number.
    ''' The row is dated now and created with cancel and status flags 'N'. Returns True after
    ''' commit.
    ''' </summary>
    Public Function SaveMedicineApprov(ByVal _prescDto As AddNewMedicineDTO) As Boolean

        Dim OleDbConnection As OleDbConnection = New OleDbConnection()
        Dim oOleDbCommand As OleDbCommand = New OleDbCommand()
        Dim oAppSett As New AppSettings
        Dim oOleDbTransaction As OleDbTransaction
        Dim sSql As String = ""
        Dim nrnslno As Integer = 0
        Dim oDoctorDAL As DoctorDAL
        Dim dtDocInfo As DataTable
        Dim srvccode As String = ""
        Dim spccode As String = ""
        Dim rank As Integer = 0
        oDoctorDAL = New DoctorDAL
        dtDocInfo = New DataTable
        srvccode = ""
        spccode = ""
        rank = 0
        Try
            sClinicalUser = oAppSett.GetClinicalUser()
            OleDbConnection.ConnectionString = oAppSett.GetConnectionString()
            OleDbConnection.Open()
            oOleDbCommand.Connection = OleDbConnection

            oOleDbTransaction = OleDbConnection.BeginTransaction()
            oOleDbCommand.Transaction = oOleDbTransaction


            ' The serial is one more than the current maximum NRN_SLNO, or 1 when the table is
            ' empty.
            sSql = "SELECT NVL(MAX(NRN_SLNO)+1,1) NRN_SLNO FROM NEWMEDREQUEST "
            oOleDbCommand.CommandText = sSql
            nrnslno = oOleDbCommand.ExecuteScalar()

            sSql = "INSERT INTO NEWMEDREQUEST (NRN_SLNO,NRD_DATE,NRC_DESC,NRC_REMARKS,NRC_DOCODE "
            sSql = sSql & "  ,NRC_CANCEL,NRC_STATUS,NRC_GENERIC_DESC,NRC_MANUFACTURER,NRC_SUPPLIER,NRC_MFCODE,"
            sSql = sSql & " NRC_SUCODE,NRC_CMCODE,NRN_QTY,NRC_PHARMACOLOGYDETL)"
            sSql = sSql & " VALUES("
            ' The eleven ? markers are positional and bind in the order of the AddWithValue calls
            ' below. Those calls follow the column list from NRC_DESC to NRC_PHARMACOLOGYDETL.
            sSql = sSql & " " & nrnslno & ",SYSDATE,?,?,"
            sSql = sSql & " ? ,'N','N',?,?,"
            sSql = sSql & " ?,?,?,?,"
            sSql = sSql & " ?,?"
            sSql = sSql & ")"
            oOleDbCommand.CommandText = sSql
            oOleDbCommand.Parameters.AddWithValue("NRC_DESC", _prescDto.NrcDesc)
            oOleDbCommand.Parameters.AddWithValue("NRC_REMARKS", _prescDto.NrcRemark)
            oOleDbCommand.Parameters.AddWithValue("NRC_DOCODE", If(_prescDto.NrcDoCode, ""))
            oOleDbCommand.Parameters.AddWithValue("NRC_GENERIC_DESC", If(_prescDto.NrcGenericDesc, ""))
            oOleDbCommand.Parameters.AddWithValue("NRC_MANUFACTURER", If(_prescDto.NrcManufacturer, ""))
            oOleDbCommand.Parameters.AddWithValue("NRC_SUPPLIER", If(_prescDto.NrcSupplier, ""))
            oOleDbCommand.Parameters.AddWithValue("NRC_MFCODE", If(_prescDto.NrcMfCode, ""))
            oOleDbCommand.Parameters.AddWithValue("NRC_SUCODE", If(_prescDto.NrcSuCode, ""))
            oOleDbCommand.Parameters.AddWithValue("NRC_CMCODE", If(_prescDto.NrcCmCode, ""))
            oOleDbCommand.Parameters.AddWithValue("NRN_QTY", If(_prescDto.NrnQty, ""))
            oOleDbCommand.Parameters.AddWithValue("NRC_PHARMACOLOGYDETL", If(_prescDto.NrcPharmacologyDetl, ""))
            oOleDbCommand.ExecuteNonQuery()

            oOleDbTransaction.Commit()

            Return True

        Catch ex As Exception

            ' Any failure returns False, and this method does not log the exception.
            Return False
        Finally
            oOleDbCommand.Dispose()
            OleDbConnection.Dispose()
        End Try
    End Function
#End Region

End Class
