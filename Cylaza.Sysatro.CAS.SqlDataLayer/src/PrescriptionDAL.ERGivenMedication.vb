' Reads and updates emergency-room medication and infusion administration records in Oracle
' tables, and loads multi-dosage schedule rows for a key. The two loaders filter on whether both
' "given by" and "checked by" are filled in. The two savers write those fields back, one UPDATE
' per item, inside a single transaction. Every method opens its own connection, reads the clinical
' schema prefix into the shared sClinicalUser field before building SQL, logs failures through
' AppSettings.SaveTextToFile, and disposes the command and connection in Finally. The loaders
' return Nothing on error; the savers and LoadMultiDosages rethrow a wrapped exception.
Imports System.Data.OracleClient
Imports Cylaza.Sysatro.CAS.Core
Imports System.Globalization

Partial Public Class PrescriptionDAL

#Region " LoadGivenERSTATMedication - CIM Dashboard Info Display "

    ''' <summary>
    ''' Builds a pending or completed ER medication list, optionally narrowed by operation key,
    ''' visit number and patient number, then copies it into a reshaped table with fresh row numbers
    ''' and fixed Saved and Removed flags.
    ''' </summary>
    Public Function LoadGivenERSTATMedication(Optional ByVal OpnKey As String = "", Optional ByVal type As String = "Y",
                                              Optional ByVal PtNo As String = "", Optional ByVal VstNo As String = "") As Data.DataTable


        Dim AppSettings As New AppSettings
        Dim oOdbcConnection As New OracleConnection
        Dim oOdbcCommand As New OracleCommand
        Dim dtMedList As New DataTable
        Dim dtMedList_New As New DataTable
        Dim sSql As String = ""
        Dim i As Integer = 0

        Try
            ' The connection string comes from GetConnectionStringForFunc, and the clinical prefix
            ' must be read before sSql is built, because the FROM clause concatenates it directly.
            oOdbcConnection.ConnectionString = AppSettings.GetConnectionStringForFunc
            oOdbcConnection.Open()

            'Gets the Integration HIS Db Clinical User into global variable, & attached before the Integration HIS Db Clinical table name in every query
            sClinicalUser = AppSettings.GetClinicalUser
            oOdbcCommand.Connection = oOdbcConnection

            ' Oracle aliases decide the column names in dtMedList, and the copy loop below reads
            ' them by those names, so renaming an alias here also means changing the loop.
            ' FULLMEDICINENAME joins medicine and brand as "medicine (brand)".
            sSql = "   SELECT A.VSN_ORDER SLNO, "
            sSql = sSql & "         A.VSN_QTY DOSAGE, "
            sSql = sSql & "         A.MR_CODE ROUTECODE, "
            sSql = sSql & "         D.MR_DESC ROUTE,  "
            sSql = sSql & "         A.REMARKS REMARKS, "
            sSql = sSql & "        to_char( A.EDT_DATE,'dd/mm/yyyy hh24:mi') as Time, "
            sSql = sSql & "         A.VSC_SLNO, "
            sSql = sSql & "         A.VSC_MEDICINE || ' (' || A.BRAND_NAME || ')' FULLMEDICINENAME, "
            sSql = sSql & "         A.ORDERBY, "
            sSql = sSql & "      G.DOC_NAME OrderedDRName," 'Added on 17.9.2019
            sSql = sSql & "         A.CHECKEDBY, "
            sSql = sSql & "         A.GIVENBY, "
            sSql = sSql & "         TO_CHAR(A.GIVENTIME,'dd/mm/yyyy hh24:mi') AS GIVENTIME,TO_CHAR(A.EMD_DATE,'dd/mm/yyyy') As OrderDate, TO_CHAR(A.EMD_TIME,'hh24:mi') As OrderTime, A.MH_CODE Mhcode, "
            sSql = sSql & "         NVL(C.UNC_ALIAS,'') UOM, "
            sSql = sSql & "         NVL(C.UN_CODE,'') UOMCode "
            sSql = sSql & "    FROM " & sClinicalUser & "ERMEDICINE A,UOM C,MEDROUTE D,DOCTOR G "
            ' type is trimmed and upper-cased, so " y" also counts. "Y" selects rows still missing
            ' a giver or a checker; any other value selects rows where both are present.
            If type.Trim.ToUpper = "Y" Then
                sSql = sSql & "   WHERE (A.GIVENBY is null OR A.CHECKEDBY is null) "
            Else
                sSql = sSql & "   WHERE  (A.GIVENBY  is not null AND A.CHECKEDBY is not null) "
            End If


            ' Each filter is added only when its argument is non-empty, and it is bound by name
            ' through the :placeholder, so the order of these blocks does not matter to
            ' OracleClient.
            If OpnKey.Length > 0 Then
                sSql = sSql & "  AND  A.OPN_KEY =:OpnKey"
                oOdbcCommand.Parameters.AddWithValue("OpnKey", OpnKey)
            End If

            If VstNo <> "" Then
                sSql = sSql & "     AND A.VSC_SLNO    =:VstNo"
                oOdbcCommand.Parameters.AddWithValue("VstNo", VstNo)
            End If
            If PtNo <> "" Then
                sSql = sSql & "     AND A.PT_NO       =:PtNo"
                oOdbcCommand.Parameters.AddWithValue("PtNo", PtNo)
            End If
            ' The (+) outer joins keep ERMEDICINE rows that have no matching route, unit or
            ' doctor; the joined ROUTE, UOM and OrderedDRName then come back as DB nulls.
            sSql = sSql & "   AND A.MR_CODE = D.MR_CODE(+)   "
            sSql = sSql & "   AND A.UN_CODE = C.UN_CODE(+)   "
            sSql = sSql & "     AND A.ORDERBY = G.DO_CODE(+) " 'Added on 17.9.2019
            sSql = sSql & "ORDER BY A.OPN_KEY "
            oOdbcCommand.CommandText = sSql

            ' The Using block closes the reader as soon as the table is loaded, before the
            ' connection is closed below.
            Using oDataReader = oOdbcCommand.ExecuteReader
                dtMedList.Load(oDataReader)
            End Using

            ' Columns added by name only are String-typed, so every value copied in below,
            ' including the integer Slno, is stored as text.
            dtMedList_New.Columns.Add("Slno")
            dtMedList_New.Columns.Add("Dosage")
            dtMedList_New.Columns.Add("Route")
            dtMedList_New.Columns.Add("RouteCode")
            dtMedList_New.Columns.Add("Remarks")
            dtMedList_New.Columns.Add("VSC_SLNO")
            dtMedList_New.Columns.Add("FullMedicineName")
            dtMedList_New.Columns.Add("Saved")
            dtMedList_New.Columns.Add("Removed")
            dtMedList_New.Columns.Add("UserCode")
            dtMedList_New.Columns.Add("ItemSlno")
            dtMedList_New.Columns.Add("OrderBy")
            dtMedList_New.Columns.Add("OrderedDRName") 'Added on 17.9.2019
            dtMedList_New.Columns.Add("CheckedBy")
            dtMedList_New.Columns.Add("GivenBy")
            dtMedList_New.Columns.Add("GivenTime")
            dtMedList_New.Columns.Add("OrderDate")
            dtMedList_New.Columns.Add("OrderTime")
            dtMedList_New.Columns.Add("Mhcode")
            dtMedList_New.Columns.Add("UOM")
            dtMedList_New.Columns.Add("UOMCode")

            ' Slno is renumbered from 1 in query order, for example 1, 2, 3 for three rows, while
            ' the database VSN_ORDER is kept separately in ItemSlno.
            For Each item As DataRow In dtMedList.Rows
                Dim NewRow = dtMedList_New.NewRow
                i = i + 1
                NewRow("Slno") = i
                ' A null dosage becomes an empty string. Otherwise Val keeps only the leading
                ' number, so "2.5" gives 2.5 and "2 tabs" gives 2.
                If IsDBNull(item("Dosage")) Then
                    NewRow("Dosage") = ""
                Else
                    NewRow("Dosage") = Val(item("Dosage"))
                End If
                NewRow("Route") = item("Route")
                NewRow("RouteCode") = item("RouteCode")
                NewRow("Remarks") = item("Remarks")
                NewRow("VSC_SLNO") = item("VSC_SLNO")
                NewRow("FullMedicineName") = item("FullMedicineName")
                ' Every loaded row is marked as already saved and not removed, so callers can tell
                ' database rows from rows they add later.
                NewRow("Saved") = 1
                NewRow("Removed") = 0
                ' ItemSlno holds the original VSN_ORDER, which the save methods need to match the
                ' row in their WHERE clause.
                NewRow("ItemSlno") = item("Slno")
                NewRow("OrderBy") = item("ORDERBY")
                NewRow("OrderedDRName") = item("OrderedDRName") 'Added on 17.9.2019
                NewRow("CheckedBy") = item("CHECKEDBY")
                NewRow("GivenBy") = item("GIVENBY")
                NewRow("GivenTime") = item("GIVENTIME")
                NewRow("OrderDate") = item("OrderDate")
                NewRow("OrderTime") = item("OrderTime")
                NewRow("Mhcode") = item("Mhcode")
                NewRow("UOM") = item("UOM")
                NewRow("UOMCode") = item("UOMCode")

                dtMedList_New.Rows.Add(NewRow)
            Next item


            ' The connection is closed explicitly on success; Finally still disposes it on every
            ' path.
            oOdbcConnection.Close()

            Return dtMedList_New

        Catch ex As Exception
            ' The log line records the declaring type, the method name, the exception message and
            ' the current request's raw URL. The caller then gets Nothing instead of an exception,
            ' so it must check for it.
            AppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name _
                                       & " : " & Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " _
                                       & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl _
                                      & " - " & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Runs on success and on failure, after either Return.
            oOdbcCommand.Dispose()
            oOdbcConnection.Dispose()
        End Try


    End Function

#End Region

#Region " Load Given Er Infusion - CIM "

    ''' <summary>
    ''' Loads pending or completed ER infusion orders with the same type and key filters as the
    ''' medication loader. It also restricts rows to the MH_CODE held in the web session and returns
    ''' the query result without reshaping.
    ''' </summary>
    Public Function LoadGivenERInfusion(Optional ByVal OpnKey As String = "", Optional ByVal type As String = "Y", Optional ByVal PtNo As String = "", Optional ByVal VstNo As String = "") As Data.DataTable


        Dim AppSettings As New AppSettings
        Dim oOdbcConnection As New OracleConnection
        Dim oOdbcCommand As New OracleCommand
        Dim dtMedList As New DataTable
        Dim dtMedList_New As New DataTable
        Dim sSql As String = ""
        Dim i As Integer = 0

        Try
            oOdbcConnection.ConnectionString = AppSettings.GetConnectionStringForFunc
            oOdbcConnection.Open()

            'Gets the Integration HIS Db Clinical User into global variable, & attached before the Integration HIS Db Clinical table name in every query
            sClinicalUser = AppSettings.GetClinicalUser
            oOdbcCommand.Connection = oOdbcConnection

            ' Saved and Removed are produced as literal '1' and '0' columns in SQL, which gives
            ' the same flags the medication loader sets in code.
            sSql = "    SELECT A.VSN_ORDER SLNO,  "
            sSql = sSql & "      A.OPN_KEY OpnKey,"
            sSql = sSql & "      A.VSC_SLNO,"
            sSql = sSql & "      A.PT_NO,"
            sSql = sSql & "      A.DO_CODE,"
            sSql = sSql & "      TO_CHAR(A.EFD_DATE,'dd/mm/yyyy') As OrderDate,"
            sSql = sSql & "      TO_CHAR(A.EFD_TIME,'hh24:mi') OrderTime,"
            sSql = sSql & "      A.FTN_CODE FluidCode,"
            sSql = sSql & "      F.FTC_DESC FluidName, "
            sSql = sSql & "     A.EFC_INFUSIONTIME InfTime,"
            sSql = sSql & "      A.FTC_ADDITIVES Additives,"
            sSql = sSql & "      A.EFN_QTY Qty,"
            sSql = sSql & "      A.EFC_ORDERBY OrderedDR,"
            sSql = sSql & "      G.DOC_NAME OrderedDRName," 'Added on 17.9.2019
            sSql = sSql & "      TO_CHAR(A.EFD_INFUSIONSTARTTIME,'dd/mm/yyyy hh24:mi') StartTime,"
            sSql = sSql & "      TO_CHAR(A.EFD_INFUSIONENDTIME,'dd/mm/yyyy hh24:mi') EndTime,"
            sSql = sSql & "      A.EFC_REMARKS Remarks,"
            sSql = sSql & "      A.US_CODE UserCode,"
            sSql = sSql & "      U.USC_NAME UserName, "
            sSql = sSql & "      A.EFC_CHECKEDBY CheckedBy, "
            sSql = sSql & "      A.EFC_GIVENBY GivenBy,"
            sSql = sSql & "      A.MH_CODE MH_CODE,"
            sSql = sSql & "     '1' As Saved,"
            sSql = sSql & "     '0' As Removed"
            ' Both ERFLUIDMEDICINE and FLUIDTYPEMAST take the clinical prefix; USERS and DOCTOR
            ' are referenced without it.
            sSql = sSql & "    FROM " & sClinicalUser & "ERFLUIDMEDICINE A, "
            sSql = sSql & "         " & sClinicalUser & "FLUIDTYPEMAST F,  "
            sSql = sSql & "          USERS U , DOCTOR G "
            ' Same rule as for medication, on the EFC_ columns: "Y" means giver or checker is
            ' still missing, anything else means both are recorded.
            If type.Trim.ToUpper = "Y" Then
                sSql = sSql & "   WHERE (A.EFC_GIVENBY is null OR A.EFC_CHECKEDBY is null) "
            Else
                sSql = sSql & "   WHERE  (A.EFC_GIVENBY  is not null AND A.EFC_CHECKEDBY  is not null) "
            End If
            If OpnKey.Length > 0 Then
                sSql = sSql & "  AND  A.OPN_KEY =:OpnKey"
                oOdbcCommand.Parameters.AddWithValue("OpnKey", OpnKey)
            End If
            If VstNo <> "" Then
                sSql = sSql & "        AND A.VSC_SLNO    =:VstNo"
                oOdbcCommand.Parameters.AddWithValue("VstNo", VstNo)
            End If
            If PtNo <> "" Then
                sSql = sSql & "        AND A.PT_NO       =:PtNo"
                oOdbcCommand.Parameters.AddWithValue("PtNo", PtNo)
            End If
            ' Outer joins leave FluidName, UserName and OrderedDRName null when the fluid, user or
            ' ordering doctor has no match.
            sSql = sSql & "         AND A.FTN_CODE  = F.FTN_CODE (+) "
            sSql = sSql & "         AND A.US_CODE = U.US_CODE(+) "
            sSql = sSql & "         AND A.EFC_ORDERBY = G.DO_CODE(+) " 'Added on 17.9.2019
            ' This filter is always applied. The value is read from Session("HoCode") through
            ' Convert.ToString, so a missing session entry gives an empty string instead of an
            ' exception.
            sSql = sSql & "        AND A.MH_CODE  =:HoCode "
            oOdbcCommand.Parameters.AddWithValue("HoCode", Convert.ToString(System.Web.HttpContext.Current.Session("HoCode")))
            sSql = sSql & "ORDER BY A.OPN_KEY "
            oOdbcCommand.CommandText = sSql

            Using oDataReader = oOdbcCommand.ExecuteReader
                dtMedList.Load(oDataReader)
            End Using


            oOdbcConnection.Close()

            ' Columns keep the Oracle alias names and types, unlike the string-typed copy built by
            ' the medication loader.
            Return dtMedList

        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name _
                                       & " : " & Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " _
                                       & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl _
                                      & " - " & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oOdbcCommand.Dispose()
            oOdbcConnection.Dispose()
        End Try


    End Function

#End Region

#Region "SaveERGivenMedication"

    ''' <summary>
    ''' Writes checked-by, given-by and given-time for each ER medication DTO in one transaction and
    ''' returns True once everything is committed. Any failure rolls back every update in the batch
    ''' and surfaces as a wrapped exception.
    ''' </summary>
    Public Function SaveERGivenMedication(_ERMedList As List(Of ERMedicationDto), Optional ByVal OpnKey As String = "") As Boolean


        Dim AppSettings As New AppSettings
        Dim oOdbcConnection As New OracleConnection
        Dim oOdbcCommand As New System.Data.OracleClient.OracleCommand
        Dim oTransaction As System.Data.OracleClient.OracleTransaction
        Dim dtMedList As New DataTable
        Dim _return As Boolean
        Dim i As Integer = 0
        Dim sSql As String = ""

        Try
            oOdbcConnection.ConnectionString = AppSettings.GetConnectionStringForFunc
            oOdbcConnection.Open()
            'Gets the Integration HIS Db Clinical User into global variable, & attached before the Integration HIS Db Clinical table name in every query
            sClinicalUser = AppSettings.GetClinicalUser
            oOdbcCommand.Connection = oOdbcConnection

            ' One transaction covers all items, so a list is stored completely or not at all.
            oTransaction = oOdbcConnection.BeginTransaction()
            oOdbcCommand.Transaction = oTransaction


            ' An empty list runs no UPDATE and still commits and returns True.
            For Each _ERMed As ERMedicationDto In _ERMedList

                ' The same command object is reused for every item, so the previous item's
                ' parameters must be cleared or the named placeholders would clash.
                oOdbcCommand.Parameters.Clear()
                sSql = " UPDATE " & sClinicalUser & "ERMEDICINE A "
                ' A non-empty CheckedBy is bound as a parameter; otherwise the column is set to
                ' the literal ''. CheckedBy must not be Nothing, because Length is read directly.
                If _ERMed.CheckedBy.Length > 0 Then
                    sSql = sSql & "   SET A.CHECKEDBY =  :CheckedBy"
                    oOdbcCommand.Parameters.AddWithValue("CheckedBy", _ERMed.CheckedBy)
                Else
                    sSql = sSql & "   SET A.CHECKEDBY =  '' "
                End If

                ' GIVENBY is updated only when GivenBY has text, and GIVENTIME only inside that
                ' branch, so a time without a giver is never written.
                If _ERMed.GivenBY.ToString <> "" Then
                    sSql = sSql & "  ,  A.GIVENBY =  :GivenBy "
                    oOdbcCommand.Parameters.AddWithValue("GivenBy", _ERMed.GivenBY.ToString)
                    ' A DateTime left at its default has zero ticks and is skipped. Otherwise the
                    ' date and time are inlined as text, for example 14:07:09 on a day becomes
                    ' 'dd/MM/yyyy 14:07:09', and then parsed back by to_date with the matching
                    ' 24-hour mask.
                    If _ERMed.GivenTime.Ticks > 0 Then
                        sSql = sSql & "    , A.GIVENTIME = to_date('" & _ERMed.GivenTime.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " " & _ERMed.GivenTime.ToString("HH:mm:ss") & "','dd/MM/yyyy hh24:mi:ss') "
                    End If
                End If

                ' OpnKey is bound as a string; the row is identified by operation key together
                ' with VSN_ORDER.
                If _ERMed.OpnKey.ToString <> "" Then
                    sSql = sSql & " WHERE A.OPN_KEY = :OpnKey  "
                    oOdbcCommand.Parameters.AddWithValue("OpnKey", CStr(_ERMed.OpnKey))
                End If
                ' If(CStr(SlNo), "") turns a Nothing serial number into an empty string before
                ' binding.
                sSql = sSql & " AND A.VSN_ORDER=:SlNo   "
                oOdbcCommand.Parameters.AddWithValue("SlNo", If(CStr(_ERMed.SlNo), ""))

                oOdbcCommand.CommandText = sSql
                oOdbcCommand.ExecuteNonQuery()


            Next


            ' Commit is reached only after every item's ExecuteNonQuery has succeeded.
            oTransaction.Commit()
            Return True

        Catch ex As Exception
            ' The rollback undoes all updates already run for earlier items. The original
            ' exception is logged and then kept as InnerException of the new one thrown.
            If oTransaction IsNot Nothing Then oTransaction.Rollback()
            AppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name _
                                       & " : " & Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " _
                                       & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl _
                                      & " - " & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to Save GIVEN ER MEDICATION", ex)
        Finally
            oOdbcCommand.Dispose()
            oOdbcConnection.Dispose()
        End Try

    End Function
#End Region

#Region "SaveERGivenInfusion- CIM"

    ''' <summary>
    ''' Same per-item transactional update as SaveERGivenMedication, but on ERFLUIDMEDICINE. It
    ''' writes the EFC_ checked-by and given-by columns and the infusion start and end times.
    ''' </summary>
    Public Function SaveERGivenInfusion(_ERInfList As List(Of ERInfusionDto), Optional ByVal OpnKey As String = "") As Boolean

        Dim AppSettings As New AppSettings
        Dim oOdbcConnection As New OracleConnection
        Dim oOdbcCommand As New System.Data.OracleClient.OracleCommand
        Dim oTransaction As System.Data.OracleClient.OracleTransaction
        Dim dtMedList As New DataTable
        Dim _return As Boolean
        Dim i As Integer = 0
        Dim sSql As String = ""

        Try
            oOdbcConnection.ConnectionString = AppSettings.GetConnectionStringForFunc
            oOdbcConnection.Open()
            'Gets the Integration HIS Db Clinical User into global variable, & attached before the Integration HIS Db Clinical table name in every query
            sClinicalUser = AppSettings.GetClinicalUser
            oOdbcCommand.Connection = oOdbcConnection

            oTransaction = oOdbcConnection.BeginTransaction()
            oOdbcCommand.Transaction = oTransaction


            For Each _ERInf As ERInfusionDto In _ERInfList

                oOdbcCommand.Parameters.Clear()
                'Replaced the Column Names
                'GIVENINFUSION to EFC_GIVENBY
                'CHECKEDBY to EFC_CHECKEDBY
                sSql = " UPDATE " & sClinicalUser & "ERFLUIDMEDICINE A "
                ' Non-empty CheckedBy is bound by name; otherwise EFC_CHECKEDBY is set to ''.
                If _ERInf.CheckedBy.Length > 0 Then
                    sSql = sSql & "   SET A.EFC_CHECKEDBY =  :CheckedBy"
                    oOdbcCommand.Parameters.AddWithValue("CheckedBy", _ERInf.CheckedBy)
                Else
                    sSql = sSql & "   SET A.EFC_CHECKEDBY =  '' "
                End If

                'GIVENINFUSION to EFC_GIVENBY
                If _ERInf.GivenBY.ToString <> "" Then
                    ' Start and end times are written only when a giver is supplied, and each one
                    ' independently, so a start time can be saved with no end time.
                    sSql = sSql & "  ,  A.EFC_GIVENBY =  :GivenBy "
                    oOdbcCommand.Parameters.AddWithValue("GivenBy", _ERInf.GivenBY.ToString)
                    ' Zero ticks, the DateTime default, means the caller gave no start time, and
                    ' the column is left unchanged.
                    If _ERInf.StartTime.Ticks > 0 Then
                        sSql = sSql & "    ,A.EFD_INFUSIONSTARTTIME = to_date('" & _ERInf.StartTime.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " " & _ERInf.StartTime.ToString("HH:mm:ss") & "','dd/MM/yyyy hh24:mi:ss')"
                    End If
                    ' The end time follows the same rule and the same dd/MM/yyyy HH:mm:ss text
                    ' round trip as the start time.
                    If _ERInf.EndTime.Ticks > 0 Then
                        sSql = sSql & "   , A.EFD_INFUSIONENDTIME = to_date('" & _ERInf.EndTime.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " " & _ERInf.EndTime.ToString("HH:mm:ss") & "','dd/MM/yyyy hh24:mi:ss') "
                    End If
                End If

                ' The row is matched on OPN_KEY plus VSN_ORDER, the same pair the medication save
                ' uses.
                If _ERInf.OpnKey.ToString <> "" Then
                    sSql = sSql & " WHERE A.OPN_KEY = :OpnKey  "
                    oOdbcCommand.Parameters.AddWithValue("OpnKey", CStr(_ERInf.OpnKey))
                End If
                ' A Nothing SlNo is bound as an empty string by the If coalesce.
                sSql = sSql & " AND A.VSN_ORDER=:SlNo   "
                oOdbcCommand.Parameters.AddWithValue("SlNo", If(CStr(_ERInf.SlNo), ""))
                oOdbcCommand.CommandText = sSql
                oOdbcCommand.ExecuteNonQuery()


            Next

            ' Reached only if every infusion UPDATE succeeded.
            oTransaction.Commit()
            Return True

        Catch ex As Exception
            ' Rolls back all earlier items, logs, and rethrows with this method's own message
            ' wrapping the original.
            If oTransaction IsNot Nothing Then oTransaction.Rollback()
            AppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name _
                                       & " : " & Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " _
                                       & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl _
                                      & " - " & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Throw New Exception("PrescriptionDAL Failed to SaveERGivenInfusion", ex)
        Finally
            oOdbcCommand.Dispose()
            oOdbcConnection.Dispose()
        End Try

    End Function

#End Region

#Region "LoadMultiDosages"

    ''' <summary>
    ''' Loads multi-dosage rows for an operation key, joined to the dosage master, optionally
    ''' narrowed by visit and item code. _RegionalLang chooses both the provider and the description
    ''' column used for MutiDosageDesc.
    ''' </summary>
    Public Function LoadMultiDosages(ByVal OPNKey As Long, Optional ByVal VisitSLno As String = "", Optional ByVal _RegionalLang As String = "N", Optional ByVal _itemcode As String = "") As DataTable
        Dim AppSettings As New AppSettings
        Dim oOleDBConnection As New OleDb.OleDbConnection
        Dim oOleDBCommand As New OleDb.OleDbCommand


        Dim oOdbcConnection As New OracleConnection
        Dim oOdbcCommand As New OracleClient.OracleCommand
        Dim dtMultiDose As New DataTable
        Dim dtMultiDose_New As New DataTable
        Dim sSql As String = ""
        Dim i As Integer = 0

        Try

            ' Only an exact "Y" (case-sensitive) uses OracleClient with the function connection
            ' string; any other value uses OleDb with GetConnectionString. Only the chosen pair is
            ' opened.
            If _RegionalLang = "Y" Then
                oOdbcConnection.ConnectionString = AppSettings.GetConnectionStringForFunc
                oOdbcConnection.Open()
                oOdbcCommand.Connection = oOdbcConnection
            Else
                oOleDBConnection.ConnectionString = AppSettings.GetConnectionString
                oOleDBConnection.Open()
                oOleDBCommand.Connection = oOleDBConnection 'to set connectionoobject to command object
            End If

            'Attached HIS DB  Clinical User from Web.config before all table in a query
            sClinicalUser = AppSettings.GetClinicalUser

            ' A null IMN_DOSAGE comes back as '0' through nvl, so Dose is never null.
            sSql = "SELECT A.IT_CODE ItemCode,A.OMN_SLNO ItemSlno,A.DS_CODE MutiDosage,nvl(A.IMN_DOSAGE,'0') as Dose,"
            sSql = sSql & "A.OMN_DAYS Period,A.DS_CODE FreqCode,A.PERIOD_TYPE PeriodType,"

            ' The regional description column is unqualified, while the default one reads
            ' B.DSC_DESC; both end up as MutiDosageDesc.
            If _RegionalLang = "Y" Then
                sSql = sSql & "DSC_DOSAGEREGLANG MutiDosageDesc," 'Added Regional Lang Column PPM - 8902
            Else
                sSql = sSql & "B.DSC_DESC MutiDosageDesc,"
            End If
            ' decode maps period codes to words, so 'W' gives Weeks and 'M' gives Months; any
            ' other code, null included, falls through to Days.
            sSql = sSql & "decode(A.PERIOD_TYPE,'D','Days','W','Weeks','H','Hours','M','Months','Days') PeriodTypeDesc,"
            sSql = sSql & " A.EMN_CODE ExtMedCode,B.FM_CODE FMCode,A.VSN_ORDER VSNORDER,OMC_Remarks MultiRemarks"
            ' OPNKey is a Long concatenated as digits, so it needs no parameter; the inner join on
            ' DS_CODE drops rows with no dosage master entry.
            sSql = sSql & " FROM " & sClinicalUser & "OPMULTIDOSAGE A," & sClinicalUser & "DOSAGEMAST B WHERE A.OPN_KEY=" & OPNKey & " AND A.DS_CODE=B.DS_CODE" 'Join of DS_CODE Between two tables for Support PPM - 15461

            ' OracleClient binds :name placeholders by name, but OleDb binds ? by position.
            ' VisitSLno must therefore be added before ItemCode, in the same order as the
            ' placeholders in the SQL.
            If VisitSLno <> "" Then
                If _RegionalLang = "Y" Then
                    sSql = sSql & " AND  A.VSC_SLNO=:VisitSLno"
                    oOdbcCommand.Parameters.AddWithValue("VisitSLno", VisitSLno)
                Else
                    sSql = sSql & " AND  A.VSC_SLNO=?"
                    oOleDBCommand.Parameters.AddWithValue("VisitSLno", VisitSLno)
                End If
            End If
            If _itemcode <> "" Then
                If _RegionalLang = "Y" Then
                    sSql = sSql & " AND  A.IT_CODE=:ItemCode"
                    oOdbcCommand.Parameters.AddWithValue("ItemCode", _itemcode)
                Else
                    sSql = sSql & " AND  A.IT_CODE=?"
                    oOleDBCommand.Parameters.AddWithValue("ItemCode", _itemcode)
                End If
            End If
            ' Rows are sorted by VSN_ORDER and then by OMN_SLNO within each order.
            sSql = sSql & " order by vsn_order,A.OMN_SLNO" 'Order by vsn_order - Support PPM -15461

            ' The same SQL text and one result table are used on either branch; only the command
            ' that runs differs.
            If _RegionalLang = "Y" Then
                oOdbcCommand.CommandText = sSql
                Using oDataReader = oOdbcCommand.ExecuteReader
                    dtMultiDose_New.Load(oDataReader)
                End Using
            Else
                oOleDBCommand.CommandText = sSql
                Using oDataReader = oOleDBCommand.ExecuteReader
                    dtMultiDose_New.Load(oDataReader)
                End Using
            End If

            ' No explicit Close here; the connection that was opened is released by Dispose in
            ' Finally.
            Return dtMultiDose_New
        Catch ex As Exception

            AppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name _
                                        & " : " & Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " _
                                        & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl _
                                       & " - " & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            ' Unlike the loaders above, this method logs and then throws instead of returning
            ' Nothing.
            Throw New Exception("Failed to LoadMultiDosages", ex)

        Finally
            ' All four objects are disposed whichever branch ran; disposing the unopened pair has
            ' no effect beyond freeing the object.
            oOleDBCommand.Dispose()
            oOleDBConnection.Dispose()
            oOdbcCommand.Dispose()
            oOdbcConnection.Dispose()
        End Try

    End Function

#End Region

End Class
