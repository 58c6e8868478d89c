' Loads the emergency-room medicine and infusion orders for one visit key from Oracle, and works
' out how many units of an item a prescription needs. LoadERMedications reads the saved medicine
' orders joined to route, unit, drug, user and doctor lookups. It copies each into a new table
' with renumbered rows and fixed Saved/Removed flags, then runs a second query per row to set a
' Billed flag. LoadERInfusionMedications returns its fluid-order query result unchanged, while
' GetTotalMedCount uses OleDb to read a frequency, a unit setting and a pack size before
' converting periods to hours. Each method opens and disposes its own connection and logs failures
' through AppSettings.SaveTextToFile.
Imports System.Data.OleDb
Imports System.Data.OracleClient
Imports Cylaza.Sysatro.CAS.SqlDataLayer.SqlDataLayers
Imports System.Web




Partial Public Class PrescriptionDAL

#Region "EMERGENCY"

    ''' <summary>
    ''' On any exception this logs and returns Nothing instead of throwing, so callers must check
    ''' for Nothing. A visit with no orders yields a table with all columns and no rows.
    ''' </summary>
    Public Function LoadERMedications(ByVal OpnKey As Long) As DataTable

        Dim oERcn As New AppSettings
        Dim dtAPP As New DataTable
        Dim cmdAPP As New OracleCommand
        Dim cnAPP As New OracleConnection
        Dim dtTable As New DataTable
        Dim RowCount As Integer = 0

        Dim sSQL As String = ""


        Try
            cnAPP.ConnectionString = oERcn.GetConnectionStringForFunc()
            cnAPP.Open()
            ' The returned prefix is placed directly before ERMEDICINE, while MEDROUTE, UOM,
            ' MEDDESC, USERS and DOCTOR are referenced without it.
            sClinicalUser = oERcn.GetClinicalUser()
            cmdAPP.Connection = cnAPP

            'Getting Previously saved order types


            sSQL = "    SELECT A.VSN_ORDER SLNO,  "
            sSQL += "         A.EDT_DATE EDITTIME, "
            sSQL += "         A.VSC_MEDICINE GENERICNAME,  "
            sSQL += "         A.CM_CODE GENERICCODE,  "
            sSQL += "         A.BRAND_NAME MEDICINENAME,  "
            sSQL += "         A.IT_CODE ITEMCODE,  "
            sSQL += "         A.VSN_QTY DOSAGE,  "
            sSQL += "         D.MR_DESC ROUTE,  "
            sSQL += "         A.MR_CODE ROUTECODE,  "
            sSQL += "         A.REMARKS REMARKS,  "
            sSQL += "         NVL(C.UNC_ALIAS,'') UOM, "
            sSQL += "         NVL(C.UN_CODE,'') UOMCode, "


            sSQL += "         A.VSC_SLNO,NVL(E.ITC_DRGCODE,'') MEDICINEDRUGCODE,  "
            sSQL += "         D.ROA_CODE ROA_CODE,  "
            sSQL += "         A.VSC_MEDICINE || ' (' || A.BRAND_NAME || ')' FULLMEDICINENAME , "
            sSQL += "         A.US_CODE US_CODE, F.USC_NAME USERNAME,  A.ORDERBY,G.DOC_NAME ORDEREDDOC, A.CHECKEDBY, A.GIVENBY,TO_CHAR(A.GIVENTIME,'dd/mm/yyyy hh24:mi') GIVENTIME, TO_CHAR(A.EMD_DATE,'dd/mm/yyyy') As OrderDate, TO_CHAR(A.EMD_TIME,'hh24:mi') As OrderTime, A.MH_CODE Mhcode "

            sSQL = sSQL & "    FROM  " & sClinicalUser & "ERMEDICINE A,  "
            sSQL += "         MEDROUTE D, UOM C, "
            sSQL += "         MEDDESC E, USERS F , DOCTOR G "

            ' OpnKey is a Long joined into the text. Ordering by VSN_ORDER fixes the sequence that
            ' the Slno renumbering below follows.
            sSQL += "   WHERE      A.OPN_KEY = " & OpnKey
            ' The (+) marks Oracle outer joins, so a medicine row is kept even with no matching
            ' lookup row; Route, UOM, MedicineDrugCode, UserName and OrderedDoc can then be
            ' DBNull.
            sSQL += "         AND A.CM_CODE = E.CM_CODE(+)  "
            sSQL += "         AND A.UN_CODE = C.UN_CODE(+)  "
            sSQL += "         AND A.IT_CODE = E.IT_CODE(+)  "
            sSQL += "         AND A.MR_CODE = D.MR_CODE(+)  "
            sSQL += "         AND A.US_CODE = F.US_CODE(+) "
            sSQL += "         AND A.ORDERBY = G.DO_CODE(+) "
            sSQL += "ORDER BY A.VSN_ORDER  "

            cmdAPP.CommandText = sSQL
            Using dr As OracleDataReader = cmdAPP.ExecuteReader
                dtAPP.Load(dr)
            End Using

            ' Columns added by name alone are String columns, so every value assigned below,
            ' including the integer counters and flags, is stored as text.
            dtTable.Columns.Add("Slno")
            dtTable.Columns.Add("EditTime")
            dtTable.Columns.Add("GenericName")
            dtTable.Columns.Add("GenericCode")
            dtTable.Columns.Add("MedicineName")
            dtTable.Columns.Add("ItemCode")
            dtTable.Columns.Add("Dosage")
            dtTable.Columns.Add("Route")
            dtTable.Columns.Add("RouteCode")
            dtTable.Columns.Add("Remarks")
            dtTable.Columns.Add("VSC_SLNO")
            dtTable.Columns.Add("MedicineDrugCode")
            dtTable.Columns.Add("ROA_CODE")
            dtTable.Columns.Add("FullMedicineName")
            dtTable.Columns.Add("Saved")
            dtTable.Columns.Add("Removed")
            dtTable.Columns.Add("UserCode")
            dtTable.Columns.Add("UserName")
            dtTable.Columns.Add("ItemSlno")
            dtTable.Columns.Add("OrderBy")
            dtTable.Columns.Add("OrderedDoc")
            dtTable.Columns.Add("CheckedBy")
            dtTable.Columns.Add("GivenBy")
            dtTable.Columns.Add("GivenTime")
            dtTable.Columns.Add("OrderDate")
            dtTable.Columns.Add("OrderTime")
            dtTable.Columns.Add("Mhcode")
            dtTable.Columns.Add("UOM")
            dtTable.Columns.Add("UOMCode")
            dtTable.Columns.Add("Billed")

            For Each dRow As DataRow In dtAPP.Rows

                Dim NewRow As DataRow
                NewRow = dtTable.NewRow()
                RowCount = RowCount + 1
                ' Slno is the 1-based position in this result, not the stored order number; the
                ' stored VSN_ORDER goes to ItemSlno. For example, saved orders 3, 7 and 9 become
                ' Slno 1, 2, 3 with ItemSlno 3, 7, 9.
                NewRow("Slno") = RowCount
                NewRow("EditTime") = dRow("EDITTIME")
                NewRow("GenericName") = dRow("GenericName")
                NewRow("GenericCode") = dRow("GenericCode")
                NewRow("MedicineName") = dRow("MedicineName")
                NewRow("ItemCode") = dRow("ItemCode")
                ' A DBNull dosage becomes an empty string. Otherwise Val parses the leading
                ' numeric part, so a stored 2.5 is kept as "2.5".
                If IsDBNull(dRow("Dosage")) = True Then
                    NewRow("Dosage") = ""
                Else
                    NewRow("Dosage") = Val(dRow("Dosage"))
                End If
                NewRow("Route") = dRow("Route")
                NewRow("RouteCode") = dRow("RouteCode")
                NewRow("Remarks") = dRow("Remarks")
                NewRow("VSC_SLNO") = dRow("VSC_SLNO")
                NewRow("MedicineDrugCode") = dRow("MedicineDrugCode")
                NewRow("ROA_CODE") = dRow("ROA_CODE")
                NewRow("FullMedicineName") = dRow("FullMedicineName")
                ' Every row loaded here is marked as already persisted and not removed.
                NewRow("Saved") = 1
                NewRow("Removed") = 0
                NewRow("UserCode") = dRow("US_CODE")
                NewRow("UserName") = dRow("USERNAME")
                NewRow("ItemSlno") = dRow("Slno")
                NewRow("OrderBy") = dRow("ORDERBY")
                NewRow("OrderedDoc") = dRow("ORDEREDDOC")
                NewRow("CheckedBy") = dRow("CHECKEDBY")
                NewRow("GivenBy") = dRow("GIVENBY")
                NewRow("GivenTime") = dRow("GIVENTIME")
                NewRow("OrderDate") = dRow("OrderDate")
                NewRow("OrderTime") = dRow("OrderTime")
                NewRow("Mhcode") = dRow("Mhcode")
                NewRow("UOM") = dRow("UOM")
                NewRow("UOMCode") = dRow("UOMCode")
                ' The billing lookup reuses the same command and open connection once per medicine
                ' row. It matches the pharmacy request master and detail for the ER module by
                ' VSC_SLNO and by the stored order number.
                sSQL = " SELECT nvl(B.DRC_MARK,'N') DRC_MARK,nvl(B.DRN_SALEQTY,0) DRN_SALEQTY,nvl(B.DRN_CANCELQTY,0) DRN_CANCELQTY,Nvl(DRC_PRIORITY,'L') DRC_PRIORITY FROM PATDRGREQMST A, PATDRGREQDET B "
                sSQL = sSQL & " where A.DR_SLNO=B.DR_SLNO and A.VSC_SLNO =:VSC_SLNO and B.DRN_ORDER=" & dRow("Slno") & "  AND A.DRC_MODULE='ER'"

                cmdAPP.CommandText = sSQL
                ' The command is shared across iterations, so earlier parameters are cleared
                ' before the single VSC_SLNO value is bound.
                cmdAPP.Parameters.Clear()
                cmdAPP.Parameters.AddWithValue("VSC_SLNO", dRow("VSC_SLNO").ToString())
                Using readerAc As OracleDataReader = cmdAPP.ExecuteReader
                    ' Only the first matching detail row is read. Billed is 1 when its DRN_SALEQTY
                    ' (column 1, NULL turned into 0) is above 0, so a sale quantity of 2 gives 1,
                    ' and 0 gives 0. No matching request also gives 0.
                    If readerAc.HasRows = True Then
                        readerAc.Read()
                        If readerAc.GetValue(1) > 0 Then
                            NewRow("Billed") = 1
                        Else
                            NewRow("Billed") = 0
                        End If
                    Else
                        NewRow("Billed") = 0
                    End If

                End Using




                dtTable.Rows.Add(NewRow)
            Next

            ' Close runs only on success; the Finally block disposes the command and connection on
            ' both paths.
            cnAPP.Close()
            Return dtTable

        Catch ex As Exception

            ' The log text combines the class and method names, the exception message and the
            ' current request's raw URL taken from HttpContext.Current.
            oERcn.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdAPP.Dispose()
            cnAPP.Dispose()
        End Try


    End Function

    ''' <summary>
    ''' Unlike LoadERMedications, the reader result is returned as loaded, with column names taken
    ''' from the SQL aliases. Saved and Removed come from constants in the query, and there is no
    ''' Billed column or renumbering. It returns Nothing after logging on failure.
    ''' </summary>
    Public Function LoadERInfusionMedications(ByVal OpnKey As Long) As DataTable

        Dim oERcn As New AppSettings
        Dim dtAPP As New DataTable
        Dim cmdAPP As New OracleCommand
        Dim cnAPP As New OracleConnection
        Dim dtTable As New DataTable
        Dim RowCount As Integer = 0

        Dim sSQL As String = ""


        Try
            cnAPP.ConnectionString = oERcn.GetConnectionStringForFunc()
            cnAPP.Open()
            sClinicalUser = oERcn.GetClinicalUser()
            cmdAPP.Connection = cnAPP

            'Getting Previously saved order types


            sSQL = "    SELECT A.VSN_ORDER SLNO,  "
            sSQL = sSQL & "      A.OPN_KEY OpnKey,"
            sSQL = sSQL & "      A.VSC_SLNO,"
            sSQL = sSQL & "      A.PT_NO,"
            sSQL = sSQL & "      A.DO_CODE,"
            sSQL = sSQL & "      TO_CHAR(A.EFD_DATE,'dd/mm/yyyy') As OrderDate,"
            sSQL = sSQL & "      TO_CHAR(A.EFD_TIME,'hh24:mi') OrderTime,"
            sSQL = sSQL & "      A.FTN_CODE FluidCode,"
            sSQL = sSQL & "      F.FTC_DESC FluidName, "
            sSQL = sSQL & "      A.EFC_INFUSIONTIME InfTime,"
            sSQL = sSQL & "      A.FTC_ADDITIVES Additives,"
            sSQL = sSQL & "      A.EFN_QTY Qty,"
            sSQL = sSQL & "      A.EFC_ORDERBY OrderedDR,"
            sSQL = sSQL & "      G.DOC_NAME OrderedDRName,"
            sSQL = sSQL & "      TO_CHAR(A.EFD_INFUSIONSTARTTIME,'hh24:mi') StartTime,"
            sSQL = sSQL & "      TO_CHAR(A.EFD_INFUSIONENDTIME,'hh24:mi') EndTime,"
            sSQL = sSQL & "      A.EFC_REMARKS Remarks,"
            sSQL = sSQL & "      A.US_CODE UserCode,"
            sSQL = sSQL & "      U.USC_NAME UserName, "
            sSQL = sSQL & "      A.EFC_CHECKEDBY CheckedBy, "
            sSQL = sSQL & "      A.EFC_GIVENBY GivenBy,"
            sSQL = sSQL & "      A.MH_CODE MH_CODE,"

            sSQL = sSQL & "     '1' As Saved,"
            ' Rate falls back to 0 when no fluid type row matches through the outer join.
            sSQL = sSQL & "     '0' As Removed,nvl(F.FTN_RATE,0) Rate "
            ' Both ERFLUIDMEDICINE and FLUIDTYPEMAST take the prefix; USERS and DOCTOR do not.
            sSQL = sSQL & "    FROM " & sClinicalUser & "ERFLUIDMEDICINE A,  "
            sSQL = sSQL & "         " & sClinicalUser & "FLUIDTYPEMAST F,  "
            sSQL += "          USERS U , DOCTOR G "
            sSQL = sSQL & "   WHERE      A.OPN_KEY = " & OpnKey
            sSQL += "         AND A.FTN_CODE = F.FTN_CODE(+) "
            sSQL += "         AND A.US_CODE = U.US_CODE(+) "
            sSQL += "         AND A.EFC_ORDERBY = G.DO_CODE(+) "
            sSQL += "ORDER BY A.VSN_ORDER  "

            cmdAPP.CommandText = sSQL
            Using dr As OracleDataReader = cmdAPP.ExecuteReader
                dtAPP.Load(dr)
            End Using

            cnAPP.Close()
            Return dtAPP

        Catch ex As Exception

            oERcn.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdAPP.Dispose()
            cnAPP.Dispose()
        End Try


    End Function


    ''' <summary>
    ''' Results depend on the lookups. An unknown FrequencyCode returns 0, and a unit not set to
    ''' auto-calculate returns 1. Otherwise the count comes from intervals, doses and pack size.
    ''' Failures are logged and rethrown wrapped, not swallowed.
    ''' </summary>
    Public Function GetTotalMedCount(ByVal FrequencyCode As Integer, ByVal dosage As Double, ByVal DosageUnit As String, ByVal Period As Double, ByVal PeriodType As String, Optional ByVal ItemCode As String = "", Optional ByVal GenericCode As String = "") As Double

        Dim cnAppSettings As New AppSettings
        Dim cnConnection As New System.Data.OleDb.OleDbConnection
        Dim cnCommand As New System.Data.OleDb.OleDbCommand


        Dim sSQL As String = ""
        Dim DosageCount As Double = 0
        Dim DosageDays As Double = 1
        Dim DosagePer As String = "D"
        Dim QtyBasedPrd As Boolean = False
        Dim mTotHours As Double = 0
        Dim mDosageHours As Double = 0
        Dim mItemTotalCount As Long = 0
        Dim mAdditionalItemCount As Double = 0
        Try

            ' This uses the OleDb connection string and provider, so parameters below are
            ' positional ? placeholders matched by order, not by name.
            cnConnection.ConnectionString = cnAppSettings.GetConnectionString
            cnConnection.Open()
            sClinicalUser = cnAppSettings.GetClinicalUser()
            cnCommand.Connection = cnConnection

            ' QTY is used as doses per interval, and DURATION and DURTYPE as the interval length
            ' and its unit. They default to 1 and 'D' when null.
            sSQL = " Select QTY,nvl(DURATION,1) DURATION,nvl(DURTYPE,'D') DURTYPE from " & sClinicalUser & "dosagemast where DS_CODE=" & FrequencyCode
            cnCommand.CommandText = sSQL
            Using cnReader As OleDbDataReader = cnCommand.ExecuteReader
                If cnReader.HasRows = True Then
                    cnReader.Read()
                    DosageCount = cnReader.GetValue(0)
                    DosageDays = cnReader.GetValue(1)
                    DosagePer = cnReader.GetValue(2)
                Else
                    ' Returning inside Using still runs the Finally block, which disposes the
                    ' command and connection.
                    Return 0
                End If
            End Using


            sSQL = " Select nvl(UN_AUTOCALCULATE,1) AUTOCALCULATE  from uom where UN_CODE=? "
            cnCommand.CommandText = sSQL
            cnCommand.Parameters.Clear()
            ' A Nothing DosageUnit is sent as an empty string rather than as a null parameter.
            cnCommand.Parameters.AddWithValue("UN_CODE", If(DosageUnit, ""))
            Using cnReader As OleDbDataReader = cnCommand.ExecuteReader
                If cnReader.HasRows = True Then
                    cnReader.Read()
                    ' A value of 1, or a NULL turned into 1, means quantity-based counting. A unit
                    ' with no row in uom is treated the same way.
                    QtyBasedPrd = IIf(cnReader.GetValue(0) = 1, True, False)
                Else
                    QtyBasedPrd = True
                End If
            End Using

            If QtyBasedPrd = True Then

                ' Without an ItemCode, mItemTotalCount stays 0, so only the two branches that do
                ' not divide by pack size can apply.
                If ItemCode.Length > 0 Then
                    sSQL = " Select nvl(itn_qty,0) itn_Qty,nvl(itc_cat_type,'G')  itc_cat_type from meddesc where IT_CODE=? "
                    cnCommand.CommandText = sSQL
                    cnCommand.Parameters.Clear()
                    cnCommand.Parameters.AddWithValue("IT_CODE", ItemCode)
                    Using cnReader As OleDbDataReader = cnCommand.ExecuteReader
                        If cnReader.HasRows = True Then
                            cnReader.Read()
                            ' itn_qty is used as the number of units per pack, and 0 when null.
                            mItemTotalCount = cnReader.GetValue(0)
                            ' For category type "I" with a frequency quantity of 0, one dose per
                            ' interval is assumed. An unknown item code sets the pack size to 1.
                            If cnReader.GetValue(1).ToString = "I" And DosageCount = 0 Then
                                DosageCount = 1
                            End If
                        Else
                            mItemTotalCount = 1
                        End If
                    End Using
                End If


                ' Months count as 30 days and years as 365. Any other PeriodType leaves mTotHours
                ' at 0, so the count comes out 0 whenever the interval hours are positive.
                Select Case PeriodType
                    Case "H"
                        mTotHours = Period
                    Case "D"
                        mTotHours = Period * 24
                    Case "W"
                        mTotHours = Period * 24 * 7
                    Case "M"
                        mTotHours = Period * 24 * 30
                    Case "Y"
                        mTotHours = Period * 24 * 365
                End Select

                ' The frequency interval is converted with the same mapping, using DURATION as the
                ' multiplier.
                Select Case DosagePer
                    Case "H"
                        mDosageHours = DosageDays
                    Case "D"
                        mDosageHours = DosageDays * 24
                    Case "W"
                        mDosageHours = DosageDays * 24 * 7
                    Case "M"
                        mDosageHours = DosageDays * 24 * 30
                    Case "Y"
                        mDosageHours = DosageDays * 24 * 365
                End Select

                ' Intervals are rounded up before multiplying. Example: Period 5 "D" gives 120
                ' hours, and frequency 3 per 1 "D" gives 24 hours, so Ceiling(120/24) = 5. With
                ' dosage 2 and pack size 10, that is 5*3*2 = 30, and 30/10 = 3 packs. A 30-hour
                ' period at 24-hour intervals counts 2 intervals.
                If mItemTotalCount > 0 And dosage > 0 Then
                    mAdditionalItemCount = Math.Ceiling(Math.Ceiling(mTotHours / mDosageHours) * DosageCount * dosage / mItemTotalCount)
                ElseIf mItemTotalCount > 0 Then
                    ' Reached when a pack size is known but dosage is 0 or negative, so dosage is
                    ' left out of the product.
                    mAdditionalItemCount = Math.Ceiling(Math.Ceiling(mTotHours / mDosageHours) * DosageCount / mItemTotalCount)
                ElseIf dosage = 0 Then
                    ' With no pack size and zero dosage, the result is intervals times doses per
                    ' interval, rounded up.
                    mAdditionalItemCount = Math.Ceiling(Math.Ceiling(mTotHours / mDosageHours) * DosageCount)
                Else
                    ' With no pack size and a non-zero dosage, the product is not rounded. Dosage
                    ' 0.5 over 5 intervals at 3 doses gives 7.5.
                    mAdditionalItemCount = Math.Ceiling(mTotHours / mDosageHours) * DosageCount * dosage
                End If

            Else
                ' Units not marked for auto-calculation always need exactly one, whatever the
                ' period.
                mAdditionalItemCount = 1
            End If
            cnConnection.Close()
            Return mAdditionalItemCount


        Catch ex As Exception
            cnAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers receive a new exception with the fixed message and the original as
            ' InnerException, after the details have been written to the log.
            Throw New Exception("Failed to Get total quantity", ex)
        Finally
            cnCommand.Dispose()
            cnConnection.Dispose()
        End Try


    End Function

#End Region


End Class
