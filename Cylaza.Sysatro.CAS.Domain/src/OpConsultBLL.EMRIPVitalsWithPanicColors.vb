' Builds the HTML table cells for one row of vital-sign data and colors a reading red when it lies
' outside the panic minimum and maximum carried in that same row. Each charted vital uses the same
' two-step test: the reading and both its limits must be present and above zero before any range
' comparison is made, otherwise a plain uncolored cell is written. The hospital settings decide
' which temperature column is shown. The callFrom argument decides which optional columns are
' written, so the number and order of cells depend on it. Any exception is logged to a text file
' and the row yields an empty string.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports System.Data.SqlClient
Imports System.Text
Imports Cylaza.Sysatro.Security
Imports System.Runtime.CompilerServices
Imports System.Web

Partial Public Class OpConsultBLL
#Region "OpConsult FormBuilder"

#End Region

#Region "EMRIPVitalswithPanic histories"

    ''' <summary>
    ''' Returns only td elements, with no enclosing tr. With callFrom empty there are 17 cells: BP,
    ''' pulse, temperature, respiration, weight, height, SpO2, PCO2, CVP, ETCO2, HCO3, PH, FHS, head
    ''' circumference, APGAR, abdominal girth and bowel wash. With any other callFrom there are 13
    ''' cells: height, head circumference, APGAR, girth and bowel wash are dropped and RBS is added
    ''' after FHS.
    ''' </summary>
    Private Function EMRIPVitalswithPanicDataColorIndication(ByVal dtRow As System.Data.DataRow, Optional callFrom As String = "") As String
        ' Used only in the Catch block, to write the error log.
        Dim gen As New AppSettings
        Dim objStrbldr As New System.Text.StringBuilder

        Try
            ' variables added to fix the defect 2274
            Dim sbpvalue, dbpvalue As Integer
            ' The settings are fetched on every call, so each rendered row performs its own
            ' lookup; only DefaultUnitOfTemp is read from them.
            Dim objSettingsDto As New HospitalSettingsDto
            Dim objSettingsBLL As New SettingsBLL
            objSettingsDto = objSettingsBLL.GetHospitalSettings()

            ' A Nothing row produces an empty string, meaning no cells at all rather than a row of
            ' blank cells.
            If Not dtRow Is Nothing Then


                ' The SBP and DBP columns are combined in column span = 2 of label SBP/DBP The fix for labeling color Background lavender if SBP or DBP is 
                ' higher or lower respectively than their set panic values. Defect 2274
                If Not (IsDBNull(dtRow("SBP")) OrElse Val(dtRow("SBP")) <= 0 OrElse Val(dtRow("SBP_PANIC_MIN")) <= 0 OrElse Val(dtRow("SBP_PANIC_MAX")) <= 0) Then
                    ' A flag of 1 means SBP can be range-checked: the value is not DBNull and the
                    ' value and both limits parse above zero through Val. A missing or zero limit
                    ' turns the check off instead of coloring the cell.
                    sbpvalue = 1
                Else
                    sbpvalue = 0
                End If
                ' Same usability test for DBP against its own limits; the two flags are kept
                ' separate because both values share one cell.
                If Not (IsDBNull(dtRow("DBP")) OrElse Val(dtRow("DBP")) <= 0 OrElse Val(dtRow("DBP_PANIC_MIN")) <= 0 OrElse Val(dtRow("DBP_PANIC_MAX")) <= 0) Then
                    dbpvalue = 1
                Else
                    dbpvalue = 0
                End If

                ' Integer Or of the two flags, so the range test runs when either reading is
                ' usable. For example, SBP 180 with limits 90 and 160 colors the cell red even
                ' when DBP is normal.
                If (sbpvalue Or dbpvalue) Then
                    ' Once the test runs, each usable reading is compared with its limits, so either
                    ' reading outside its range colors the shared SBP/DBP cell red.
                    If ((sbpvalue = 1 AndAlso (Val(dtRow("SBP")) < Val(dtRow("SBP_PANIC_MIN")) Or Val(dtRow("SBP")) > Val(dtRow("SBP_PANIC_MAX")))) Or (dbpvalue = 1 AndAlso (Val(dtRow("DBP")) < Val(dtRow("DBP_PANIC_MIN")) Or Val(dtRow("DBP")) > Val(dtRow("DBP_PANIC_MAX"))))) Then 'Defect 2274 take either SBP or DBP beyond its panic values and color red

                        ' The displayed text depends only on SBP being nonzero. With SBP blank and
                        ' a usable DBP of 130 against limits 50 and 100, the cell is red but shows
                        ' no text.
                        objStrbldr.AppendLine("<td class='TableData Hidevitalcol flagclass' style='text-align:center;color:red;'> " & If(Val(dtRow("SBP")) <> 0, dtRow("SBP") & "/" & dtRow("DBP"), "") & "</td>")
                    Else
                        objStrbldr.AppendLine("<td class='TableData Hidevitalcol flagclass' style='text-align:center'> " & If(Val(dtRow("SBP")) <> 0, dtRow("SBP") & "/" & dtRow("DBP"), "") & "</td>")
                    End If
                Else
                    ' Reached when neither reading can be range-checked; the value is still shown
                    ' whenever SBP is nonzero.
                    objStrbldr.AppendLine("<td class='TableData Hidevitalcol flagclass' style='text-align:center'> " & If(Val(dtRow("SBP")) <> 0, dtRow("SBP") & "/" & dtRow("DBP"), "") & "</td>")
                End If

                ' Pulse, like every single-value vital below, is compared against its own limit
                ' pair. For example, 130 against limits 50 and 120 is shown in red.
                If Not ((IsDBNull(dtRow("Pulse")) OrElse (Val(dtRow("Pulse")) <= 0) OrElse (Val(dtRow("PULSE_PANIC_MIN")) <= 0) OrElse (Val(dtRow("PULSE_PANIC_MAX")) <= 0))) Then
                    If (Val(dtRow("Pulse")) < Val(dtRow("PULSE_PANIC_MIN")) Or Val(dtRow("Pulse")) > Val(dtRow("PULSE_PANIC_MAX"))) Then
                        objStrbldr.AppendLine("<td class='TableData' style='text-align:center;color:red;'> " & If(Val(dtRow("Pulse")) <> 0, dtRow("Pulse"), "") & "</td>")
                    Else
                        objStrbldr.AppendLine("<td class='TableData' style='text-align:center'> " & If(Val(dtRow("Pulse")) <> 0, dtRow("Pulse"), "") & "</td>")
                    End If
                Else
                    ' Only zero is blanked here. A negative pulse fails the usability test, lands
                    ' in this branch and is shown as-is without color.
                    objStrbldr.AppendLine("<td class='TableData' style='text-align:center'> " & If(Val(dtRow("Pulse")) <> 0, dtRow("Pulse"), "") & "</td>")
                End If

                ' The comparison is exact, so only an uppercase F selects the FarenHeat column.
                ' Any other unit value reads Temperature instead.
                If objSettingsDto.DefaultUnitOfTemp = "F" Then
                    ' Both temperature columns are checked against the same TEMP_PANIC limits, so
                    ' those limits must be in whatever unit the chosen column uses.
                    If Not ((IsDBNull(dtRow("FarenHeat")) OrElse (Val(dtRow("FarenHeat")) <= 0) OrElse (Val(dtRow("TEMP_PANIC_MIN")) <= 0) OrElse (Val(dtRow("TEMP_PANIC_MAX")) <= 0))) Then
                        If (Val(dtRow("FarenHeat")) < Val(dtRow("TEMP_PANIC_MIN")) Or Val(dtRow("FarenHeat")) > Val(dtRow("TEMP_PANIC_MAX"))) Then
                            objStrbldr.AppendLine("<td class='TableData' style='text-align:center;color:red;'> " & If(Val(dtRow("FarenHeat")) <> 0, dtRow("FarenHeat"), "") & "</td>")

                        Else
                            objStrbldr.AppendLine("<td class='TableData' style='text-align:center'> " & If(Val(dtRow("FarenHeat")) <> 0, dtRow("FarenHeat"), "") & "</td>")
                        End If
                    Else
                        objStrbldr.AppendLine("<td class='TableData' style='text-align:center'> " & If(Val(dtRow("FarenHeat")) <> 0, dtRow("FarenHeat"), "") & "</td>")
                    End If
                Else
                    ' Non-F branch: same test and cell layout as above, applied to the Temperature
                    ' column.
                    If Not ((IsDBNull(dtRow("Temperature")) OrElse (Val(dtRow("Temperature")) <= 0) OrElse (Val(dtRow("TEMP_PANIC_MIN")) <= 0) OrElse (Val(dtRow("TEMP_PANIC_MAX")) <= 0))) Then
                        If (Val(dtRow("Temperature")) < Val(dtRow("TEMP_PANIC_MIN")) Or Val(dtRow("Temperature")) > Val(dtRow("TEMP_PANIC_MAX"))) Then
                            objStrbldr.AppendLine("<td class='TableData' style='text-align:center;color:red;'> " & If(Val(dtRow("Temperature")) <> 0, dtRow("Temperature"), "") & "</td>")

                        Else
                            objStrbldr.AppendLine("<td class='TableData' style='text-align:center'> " & If(Val(dtRow("Temperature")) <> 0, dtRow("Temperature"), "") & "</td>")
                        End If
                    Else
                        objStrbldr.AppendLine("<td class='TableData' style='text-align:center'> " & If(Val(dtRow("Temperature")) <> 0, dtRow("Temperature"), "") & "</td>")
                    End If
                End If

                ' Respiration follows the same present, positive and out-of-range rule.
                If Not ((IsDBNull(dtRow("Respiration")) OrElse (Val(dtRow("Respiration")) <= 0) OrElse (Val(dtRow("RESP_PANIC_MIN")) <= 0) OrElse (Val(dtRow("RESP_PANIC_MAX")) <= 0))) Then
                    If (Val(dtRow("Respiration")) < Val(dtRow("RESP_PANIC_MIN")) Or Val(dtRow("Respiration")) > Val(dtRow("RESP_PANIC_MAX"))) Then
                        objStrbldr.AppendLine("<td class='TableData' style='text-align:center;color:red;'> " & If(Val(dtRow("Respiration")) <> 0, dtRow("Respiration"), "") & "</td>")
                    Else
                        objStrbldr.AppendLine("<td class='TableData' style='text-align:center'> " & If(Val(dtRow("Respiration")) <> 0, dtRow("Respiration"), "") & "</td>")
                    End If
                Else
                    objStrbldr.AppendLine("<td class='TableData' style='text-align:center'> " & If(Val(dtRow("Respiration")) <> 0, dtRow("Respiration"), "") & "</td>")
                End If

                ' Weight uses the VTN_WEIGHT column and the WEIGHT_PANIC limits.
                If Not ((IsDBNull(dtRow("VTN_WEIGHT")) OrElse (Val(dtRow("VTN_WEIGHT")) <= 0) OrElse (Val(dtRow("WEIGHT_PANIC_MIN")) <= 0) OrElse (Val(dtRow("WEIGHT_PANIC_MAX")) <= 0))) Then
                    If (Val(dtRow("VTN_WEIGHT")) < Val(dtRow("WEIGHT_PANIC_MIN")) Or Val(dtRow("VTN_WEIGHT")) > Val(dtRow("WEIGHT_PANIC_MAX"))) Then
                        objStrbldr.AppendLine("<td class='TableData' style='text-align:center;color:red;'> " & If(Val(dtRow("VTN_WEIGHT")) <> 0, dtRow("VTN_WEIGHT"), "") & "</td>")

                    Else
                        objStrbldr.AppendLine("<td class='TableData' style='text-align:center'> " & If(Val(dtRow("VTN_WEIGHT")) <> 0, dtRow("VTN_WEIGHT"), "") & "</td>")
                    End If
                Else
                    objStrbldr.AppendLine("<td class='TableData' style='text-align:center'> " & If(Val(dtRow("VTN_WEIGHT")) <> 0, dtRow("VTN_WEIGHT"), "") & "</td>")
                End If

                'Defect 2450
                If callFrom = "" Then
                    ' Height is written only for the default empty callFrom. Any other caller gets
                    ' no height cell, which shifts every later cell one place to the left.
                    If Not ((IsDBNull(dtRow("VTN_HEIGHT")) OrElse (Val(dtRow("VTN_HEIGHT")) <= 0) OrElse (Val(dtRow("HEIGHT_PANIC_MIN")) <= 0) OrElse (Val(dtRow("HEIGHT_PANIC_MAX")) <= 0))) Then
                        If (Val(dtRow("VTN_HEIGHT")) < Val(dtRow("HEIGHT_PANIC_MIN")) Or Val(dtRow("VTN_HEIGHT")) > Val(dtRow("HEIGHT_PANIC_MAX"))) Then
                            objStrbldr.AppendLine("<td class='TableData' style='text-align:center;color:red;'> " & If(Val(dtRow("VTN_HEIGHT")) <> 0, dtRow("VTN_HEIGHT"), "") & "</td>")

                        Else
                            objStrbldr.AppendLine("<td class='TableData' style='text-align:center'> " & If(Val(dtRow("VTN_HEIGHT")) <> 0, dtRow("VTN_HEIGHT"), "") & "</td>")
                        End If
                    Else
                        objStrbldr.AppendLine("<td class='TableData' style='text-align:center'> " & If(Val(dtRow("VTN_HEIGHT")) <> 0, dtRow("VTN_HEIGHT"), "") & "</td>")
                    End If
                End If

                ' SpO2 cells carry the Hidevitalcol and flagclass classes, as the BP cell does,
                ' unlike the pulse, temperature, respiration, weight and height cells. A reading
                ' such as 85 against limits 92 and 100 is shown in red.
                If Not ((IsDBNull(dtRow("SPO2")) OrElse (Val(dtRow("SPO2")) <= 0) OrElse (Val(dtRow("SPO2_PANIC_MIN")) <= 0) OrElse (Val(dtRow("SPO2_PANIC_MAX")) <= 0))) Then
                    If (Val(dtRow("SPO2")) < Val(dtRow("SPO2_PANIC_MIN")) Or Val(dtRow("SPO2")) > Val(dtRow("SPO2_PANIC_MAX"))) Then
                        objStrbldr.AppendLine("<td class='TableData  Hidevitalcol flagclass' style='text-align:center;color:red;'> " & If(Val(dtRow("SPO2")) <> 0, dtRow("SPO2"), "") & "</td>")
                    Else
                        objStrbldr.AppendLine("<td class='TableData  Hidevitalcol flagclass' style='text-align:center'> " & If(Val(dtRow("SPO2")) <> 0, dtRow("SPO2"), "") & "</td>")

                    End If
                Else
                    objStrbldr.AppendLine("<td class='TableData  Hidevitalcol flagclass' style='text-align:center'> " & If(Val(dtRow("SPO2")) <> 0, dtRow("SPO2"), "") & "</td>")

                End If
                ' PCO2 through FHS have no panic limits in the row. Their raw values are written
                ' without color, and no zero check is made, so a stored 0 is displayed.
                objStrbldr.AppendLine("<td class='TableData Hidevitalcol flagclass'" & "style='text-align:center'>")
                ' A DBNull value leaves the cell empty, but the td element is still written so the
                ' column count stays fixed.
                If Not IsDBNull(dtRow("PCO2")) Then
                    objStrbldr.AppendLine(dtRow("PCO2"))
                End If
                objStrbldr.AppendLine("</td>")
                ' CVP uses the same raw-value pattern.
                objStrbldr.AppendLine("<td class='TableData Hidevitalcol flagclass'" & " style='text-align:center'>")
                If Not IsDBNull(dtRow("CVP")) Then
                    objStrbldr.AppendLine(dtRow("CVP"))
                End If
                objStrbldr.AppendLine("</td>")
                ' ETCO2 uses the same raw-value pattern.
                objStrbldr.AppendLine("<td class='TableData Hidevitalcol flagclass'" & " style='text-align:center'>")
                If Not IsDBNull(dtRow("ETCO2")) Then
                    objStrbldr.AppendLine(dtRow("ETCO2"))
                End If
                objStrbldr.AppendLine("</td>")
                ' HCO3 uses the same raw-value pattern.
                objStrbldr.AppendLine("<td class='TableData Hidevitalcol flagclass'" & " style='text-align:center'>")
                If Not IsDBNull(dtRow("HCO3")) Then
                    objStrbldr.AppendLine(dtRow("HCO3"))
                End If
                objStrbldr.AppendLine("</td>")
                ' PH uses the same raw-value pattern.
                objStrbldr.AppendLine("<td class='TableData Hidevitalcol flagclass'" & " style='text-align:center'>")
                If Not IsDBNull(dtRow("PH")) Then
                    objStrbldr.AppendLine(dtRow("PH"))
                End If
                objStrbldr.AppendLine("</td>")
                ' FHS uses the same raw-value pattern.
                objStrbldr.AppendLine("<td class='TableData Hidevitalcol flagclass'" & " style='text-align:center'>")
                If Not IsDBNull(dtRow("FHS")) Then
                    objStrbldr.AppendLine(dtRow("FHS"))
                End If
                objStrbldr.AppendLine("</td>")
                'Defect 2450
                If callFrom = "" Then
                    ' Head circumference is range-checked only for the empty callFrom, against the
                    ' HEADC_PANIC limits.
                    If Not ((IsDBNull(dtRow("VTN_HC")) OrElse (Val(dtRow("VTN_HC")) <= 0) OrElse (Val(dtRow("HEADC_PANIC_MIN")) <= 0) OrElse (Val(dtRow("HEADC_PANIC_MAX")) <= 0))) Then
                        If (Val(dtRow("VTN_HC")) < Val(dtRow("HEADC_PANIC_MIN")) Or Val(dtRow("VTN_HC")) > Val(dtRow("HEADC_PANIC_MAX"))) Then
                            objStrbldr.AppendLine("<td class='TableData  Hidevitalcol flagclass' style='text-align:center;color:red;'> " & If(Val(dtRow("VTN_HC")) <> 0, dtRow("VTN_HC"), "") & "</td>")
                        Else
                            objStrbldr.AppendLine("<td class='TableData  Hidevitalcol flagclass' style='text-align:center'> " & If(Val(dtRow("VTN_HC")) <> 0, dtRow("VTN_HC"), "") & "</td>")

                        End If
                    Else
                        objStrbldr.AppendLine("<td class='TableData  Hidevitalcol flagclass' style='text-align:center'> " & If(Val(dtRow("VTN_HC")) <> 0, dtRow("VTN_HC"), "") & "</td>")

                    End If
                End If
                ' RBS appears only for a non-empty callFrom, in the position head circumference
                ' takes in the default layout. It is written raw, with no range check.
                If callFrom <> "" Then
                    objStrbldr.AppendLine("<td class='TableData Hidevitalcol flagclass' style='text-align:center;'>")
                    If Not IsDBNull(dtRow("RBS")) Then
                        objStrbldr.AppendLine(dtRow("RBS"))
                    End If
                    objStrbldr.AppendLine("</td>")
                End If

                'Defect 2450
                If callFrom = "" Then
                    ' APGAR is compared against the VNN_APGAR_PANIC columns; these limit names do
                    ' not share the VTN prefix of the reading.
                    If Not ((IsDBNull(dtRow("VTN_APGAR")) OrElse (Val(dtRow("VTN_APGAR")) <= 0) OrElse (Val(dtRow("VNN_APGAR_PANIC_MIN")) <= 0) OrElse (Val(dtRow("VNN_APGAR_PANIC_MAX")) <= 0))) Then
                        If (Val(dtRow("VTN_APGAR")) < Val(dtRow("VNN_APGAR_PANIC_MIN")) Or Val(dtRow("VTN_APGAR")) > Val(dtRow("VNN_APGAR_PANIC_MAX"))) Then
                            objStrbldr.AppendLine("<td class='TableData  Hidevitalcol flagclass' style='text-align:center;color:red;'> " & If(Val(dtRow("VTN_APGAR")) <> 0, dtRow("VTN_APGAR"), "") & "</td>")
                        Else
                            objStrbldr.AppendLine("<td class='TableData  Hidevitalcol flagclass' style='text-align:center'> " & If(Val(dtRow("VTN_APGAR")) <> 0, dtRow("VTN_APGAR"), "") & "</td>")

                        End If
                    Else
                        objStrbldr.AppendLine("<td class='TableData  Hidevitalcol flagclass' style='text-align:center'> " & If(Val(dtRow("VTN_APGAR")) <> 0, dtRow("VTN_APGAR"), "") & "</td>")

                    End If

                    ' Abdominal girth follows the same rule, with VNN_ABDOMGIRTH_PANIC limits.
                    If Not ((IsDBNull(dtRow("VTN_ABDOMGIRTH")) OrElse (Val(dtRow("VTN_ABDOMGIRTH")) <= 0) OrElse (Val(dtRow("VNN_ABDOMGIRTH_PANIC_MIN")) <= 0) OrElse (Val(dtRow("VNN_ABDOMGIRTH_PANIC_MAX")) <= 0))) Then
                        If (Val(dtRow("VTN_ABDOMGIRTH")) < Val(dtRow("VNN_ABDOMGIRTH_PANIC_MIN")) Or Val(dtRow("VTN_ABDOMGIRTH")) > Val(dtRow("VNN_ABDOMGIRTH_PANIC_MAX"))) Then
                            objStrbldr.AppendLine("<td class='TableData  Hidevitalcol flagclass' style='text-align:center;color:red;'> " & If(Val(dtRow("VTN_ABDOMGIRTH")) <> 0, dtRow("VTN_ABDOMGIRTH"), "") & "</td>")
                        Else
                            objStrbldr.AppendLine("<td class='TableData  Hidevitalcol flagclass' style='text-align:center'> " & If(Val(dtRow("VTN_ABDOMGIRTH")) <> 0, dtRow("VTN_ABDOMGIRTH"), "") & "</td>")

                        End If
                    Else
                        objStrbldr.AppendLine("<td class='TableData  Hidevitalcol flagclass' style='text-align:center'> " & If(Val(dtRow("VTN_ABDOMGIRTH")) <> 0, dtRow("VTN_ABDOMGIRTH"), "") & "</td>")

                    End If

                    ' Bowel wash is the final cell of the default layout and is written raw when
                    ' present.
                    objStrbldr.AppendLine("<td class='TableData Hidevitalcol flagclass' style='text-align:center'>")
                    If Not IsDBNull(dtRow("BowelWash")) Then
                        objStrbldr.AppendLine(dtRow("BowelWash"))
                    End If
                    objStrbldr.AppendLine("</td>")
                End If

                ' Cells are returned in the order they were appended, so adding or moving a column
                ' here changes every column after it.
                Return objStrbldr.ToString
            Else
                Return ""
            End If


        Catch ex As Exception
            ' The log entry records the method name, the exception message and the raw URL of the
            ' current request.
            gen.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl)
            ' After an error the row yields no cells at all, rather than the cells built before
            ' the failure.
            Return ""
        End Try

    End Function
#End Region


End Class
