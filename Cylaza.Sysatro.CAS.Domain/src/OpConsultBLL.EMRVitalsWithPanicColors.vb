' Renders one vital-signs record as HTML table rows and colours a value red when it lies outside
' the panic bounds stored in the same row. The single function first reads the hospital settings,
' which supply only the temperature unit. It then walks a fixed sequence of measurements,
' appending one `<tr>` per non-zero value to a StringBuilder, and returns the joined markup with
' no enclosing `<table>`. A null row gives an empty string, and so does any exception, which is
' logged with the method name and request URL. A non-empty callFrom leaves out the BSA and
' waist-circumference rows.
Imports System.Data.OracleClient
Imports System.Data.SqlClient
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.Security
Imports SautinSoft
Imports System.IO
Imports System.Text

Partial Public Class OpConsultBLL

#Region "VitalSigns"

    ''' <summary>
    ''' Every column named in the body must exist in the row's table, because indexing a missing
    ''' column throws and the catch turns the whole result into an empty string, not a partial
    ''' table. Each checked vital follows the same three-way pattern: coloured when out of range,
    ''' plain when in range, and plain when its bounds are unusable.
    ''' </summary>
    Public Function EMRVitalswithPanicDataColorIndication(dtRow As DataRow, Optional callFrom As String = "") As String
        ' Used only inside the catch block, to write the exception text to a file.
        Dim genFunction As New AppSettings
        Dim sbPrint As New StringBuilder  ''To made the code faster sbPrint set.
        Try
            Dim hsDTO As New HospitalSettingsDto
            Dim objSettingsBLL As New SettingsBLL
            ' Settings are fetched on every call, even when dtRow is Nothing, and a failure here
            ' also ends in the catch. Only DefaultUnitOfTemp is read from the result.
            hsDTO = objSettingsBLL.GetHospitalSettings()
            If dtRow IsNot Nothing Then

                ' The range check runs only when the reading and both bounds are above zero. Val
                ' returns 0 for non-numeric text, so a blank, zero or unparsable bound turns the
                ' check off and the value is shown uncoloured.
                If Not IsDBNull(dtRow("TEMPERATURE")) AndAlso Val(dtRow("TEMPERATURE")) > 0 AndAlso Val(dtRow("TEMP_PANIC_MIN")) > 0 AndAlso Val(dtRow("TEMP_PANIC_MAX")) > 0 Then
                    ' The bounds are exclusive. With TEMP_PANIC_MIN 97 and TEMP_PANIC_MAX 100, a
                    ' reading of 101 turns red, while 100 or 97 stays plain.
                    If Val(dtRow("TEMPERATURE")) < Val(dtRow("TEMP_PANIC_MIN")) Or Val(dtRow("TEMPERATURE")) > Val(dtRow("TEMP_PANIC_MAX")) Then
                        ' In this branch the `<> 0` test always passes, because the gate above
                        ' already required a positive reading. The unit prints as F only when
                        ' DefaultUnitOfTemp is exactly "F"; any other setting prints C.
                        sbPrint.AppendLine(IIf(Val(dtRow("TEMPERATURE")) <> 0, "<tr ><td >Temperature</td><td  style='color:red;'> <b> " & dtRow("TEMPERATURE") & "<label style='font-size:8px;display:inline-block;vertical-align:top;'> O</label> " & IIf(hsDTO.DefaultUnitOfTemp = "F", "F", "C") & "</b></td></tr>", ""))
                    Else
                        sbPrint.AppendLine(IIf(Val(dtRow("TEMPERATURE")) <> 0, "<tr ><td >Temperature</td><td> <b> " & dtRow("TEMPERATURE") & "<label style='font-size:8px;display:inline-block;vertical-align:top;'> O</label> " & IIf(hsDTO.DefaultUnitOfTemp = "F", "F", "C") & "</b></td></tr>", ""))
                    End If
                Else
                    ' This is the branch where the `<> 0` test matters: a zero or non-numeric
                    ' reading yields an empty line instead of a row. IIf evaluates both of its
                    ' arguments, so the markup string is built even when it is discarded.
                    sbPrint.AppendLine(IIf(Val(dtRow("TEMPERATURE")) <> 0, "<tr ><td >Temperature</td><td> <b> " & dtRow("TEMPERATURE") & "<label style='font-size:8px;display:inline-block;vertical-align:top;'> O</label> " & IIf(hsDTO.DefaultUnitOfTemp = "F", "F", "C") & "</b></td></tr>", ""))
                End If

                ' Pulse uses the same gate as temperature, with the PULSE_PANIC_MIN and
                ' PULSE_PANIC_MAX columns.
                If Not IsDBNull(dtRow("PULSE")) AndAlso Val(dtRow("PULSE")) > 0 AndAlso Val(dtRow("PULSE_PANIC_MIN")) > 0 AndAlso Val(dtRow("PULSE_PANIC_MAX")) > 0 Then

                    ' The red style is the only out-of-range marker; no text or symbol is added to
                    ' the cell.
                    If Val(dtRow("PULSE")) < Val(dtRow("PULSE_PANIC_MIN")) Or Val(dtRow("PULSE")) > Val(dtRow("PULSE_PANIC_MAX")) Then
                        sbPrint.AppendLine(IIf(Val(dtRow("PULSE")) <> 0, "<tr><td >Pulse</td><td style='color:red;'>  <b> " & dtRow("PULSE") & "/min </b></td></tr>", ""))
                    Else
                        sbPrint.AppendLine(IIf(Val(dtRow("PULSE")) <> 0, "<tr><td >Pulse</td><td>  <b> " & dtRow("PULSE") & "/min </b></td></tr>", ""))
                    End If

                Else

                    sbPrint.AppendLine(IIf(Val(dtRow("PULSE")) <> 0, "<tr><td >Pulse</td><td>  <b> " & dtRow("PULSE") & "/min </b></td></tr>", ""))
                End If

                ' The respiration bounds come from RESP_PANIC_MIN and RESP_PANIC_MAX, not from
                ' columns spelled out in full.
                If Not IsDBNull(dtRow("RESPIRATION")) AndAlso Val(dtRow("RESPIRATION")) > 0 AndAlso Val(dtRow("RESP_PANIC_MIN")) > 0 AndAlso Val(dtRow("RESP_PANIC_MAX")) > 0 Then
                    If Val(dtRow("RESPIRATION")) < Val(dtRow("RESP_PANIC_MIN")) Or Val(dtRow("RESPIRATION")) > Val(dtRow("RESP_PANIC_MAX")) Then
                        sbPrint.AppendLine(IIf(Val(dtRow("RESPIRATION")) <> 0, "<tr><td >Respiration</td><td style='color:red;'>  <b> " & dtRow("RESPIRATION") & "/min </b></td></tr>", ""))
                    Else
                        sbPrint.AppendLine(IIf(Val(dtRow("RESPIRATION")) <> 0, "<tr><td >Respiration</td><td>  <b> " & dtRow("RESPIRATION") & "/min </b></td></tr>", ""))
                    End If

                Else
                    sbPrint.AppendLine(IIf(Val(dtRow("RESPIRATION")) <> 0, "<tr><td >Respiration</td><td>  <b> " & dtRow("RESPIRATION") & "/min </b></td></tr>", ""))
                End If

                ' Despite its name, this flag is 1 whenever SBP is present and positive and both
                ' of its bounds are positive, whether or not SBP is in range. It says the range
                ' test is possible, not that the reading is normal.
                Dim isSBPNormal As Integer = IIf(Not IsDBNull(dtRow("SBP")) AndAlso Val(dtRow("SBP")) > 0 AndAlso Val(dtRow("SBP_PANIC_MIN")) > 0 AndAlso Val(dtRow("SBP_PANIC_MAX")) > 0, 1, 0)

                ' Built the same way as the SBP flag, so each pressure can be checked on its own
                ' bounds even when the other has none.
                Dim isDBPNormal As Integer = IIf(Not IsDBNull(dtRow("DBP")) AndAlso Val(dtRow("DBP")) > 0 AndAlso Val(dtRow("DBP_PANIC_MIN")) > 0 AndAlso Val(dtRow("DBP_PANIC_MAX")) > 0, 1, 0)

                ' Or on two Integer flags is a bitwise Or, so the range test below runs when
                ' either pressure has usable bounds. Once it runs, it tests each pressure that
                ' has usable bounds.
                If isSBPNormal Or isDBPNormal Then
                    ' One cell shows both pressures, so either one out of range colours the whole
                    ' pair. For example, SBP 120 within 90–140 and DBP 110 over a DBP max of 90
                    ' makes "120/110" red. AndAlso skips the check for any pressure whose flag is
                    ' 0.
                    If (isSBPNormal = 1 AndAlso (Val(dtRow("SBP")) < Val(dtRow("SBP_PANIC_MIN")) Or Val(dtRow("SBP")) > Val(dtRow("SBP_PANIC_MAX")))) Or (isDBPNormal = 1 AndAlso (Val(dtRow("DBP")) < Val(dtRow("DBP_PANIC_MIN")) Or Val(dtRow("DBP")) > Val(dtRow("DBP_PANIC_MAX")))) Then
                        ' The row exists only when SBP is non-zero, so a DBP reading without an
                        ' SBP never appears, even when the DBP is out of range.
                        sbPrint.AppendLine(IIf(Val(dtRow("SBP")) <> 0, "<tr><td >Blood Pressure</td><td style='color:red;'>  <b> " & dtRow("SBP") & "/" & dtRow("DBP") & " mm Hg </b></td></tr>", ""))
                    Else
                        sbPrint.AppendLine(IIf(Val(dtRow("SBP")) <> 0, "<tr><td >Blood Pressure</td><td>  <b> " & dtRow("SBP") & "/" & dtRow("DBP") & " mm Hg </b></td></tr>", ""))
                    End If

                Else
                    sbPrint.AppendLine(IIf(Val(dtRow("SBP")) <> 0, "<tr><td >Blood Pressure</td><td>  <b> " & dtRow("SBP") & "/" & dtRow("DBP") & " mm Hg </b></td></tr>", ""))
                End If


                ' Example: WEIGHT 2 with WEIGHT_PANIC_MIN 3 and WEIGHT_PANIC_MAX 150 falls below
                ' the minimum and is shown red in kg.
                If Not IsDBNull(dtRow("WEIGHT")) AndAlso Val(dtRow("WEIGHT")) > 0 AndAlso Val(dtRow("WEIGHT_PANIC_MIN")) > 0 AndAlso Val(dtRow("WEIGHT_PANIC_MAX")) > 0 Then

                    If Val(dtRow("WEIGHT")) < Val(dtRow("WEIGHT_PANIC_MIN")) Or Val(dtRow("WEIGHT")) > Val(dtRow("WEIGHT_PANIC_MAX")) Then
                        sbPrint.AppendLine(IIf(Val(dtRow("WEIGHT")) <> 0, "<tr><td >Weight</td><td style='color:red;'>  <b> " & dtRow("WEIGHT") & " kg </b></td></tr>", ""))
                    Else
                        sbPrint.AppendLine(IIf(Val(dtRow("WEIGHT")) <> 0, "<tr><td >Weight</td><td>  <b> " & dtRow("WEIGHT") & " kg </b></td></tr>", ""))
                    End If

                Else
                    sbPrint.AppendLine(IIf(Val(dtRow("WEIGHT")) <> 0, "<tr><td >Weight</td><td>  <b> " & dtRow("WEIGHT") & " kg </b></td></tr>", ""))
                End If


                ' Height follows the same rule with HEIGHT_PANIC_MIN and HEIGHT_PANIC_MAX, shown
                ' in cm.
                If Not IsDBNull(dtRow("HEIGHT")) AndAlso Val(dtRow("HEIGHT")) > 0 AndAlso Val(dtRow("HEIGHT_PANIC_MIN")) > 0 AndAlso Val(dtRow("HEIGHT_PANIC_MAX")) > 0 Then

                    If Val(dtRow("HEIGHT")) < Val(dtRow("HEIGHT_PANIC_MIN")) Or Val(dtRow("HEIGHT")) > Val(dtRow("HEIGHT_PANIC_MAX")) Then
                        sbPrint.AppendLine(IIf(Val(dtRow("HEIGHT")) <> 0, "<tr><td >Height</td><td style='color:red;'>  <b> " & dtRow("HEIGHT") & " cm </b></td></tr>", ""))
                    Else
                        sbPrint.AppendLine(IIf(Val(dtRow("HEIGHT")) <> 0, "<tr><td >Height</td><td>  <b> " & dtRow("HEIGHT") & " cm </b></td></tr>", ""))
                    End If

                Else
                    sbPrint.AppendLine(IIf(Val(dtRow("HEIGHT")) <> 0, "<tr><td >Height</td><td>  <b> " & dtRow("HEIGHT") & " cm </b></td></tr>", ""))
                End If
                ' BMI has no panic check and is never coloured; it appears whenever its value is
                ' non-zero.
                sbPrint.AppendLine(IIf(Val(dtRow("BMI")) <> 0, "<tr><td >BMI</td><td>  <b> " & dtRow("BMI") & " kg/m<sup>2</sup> </b></td></tr>", ""))
                ' Any non-empty callFrom suppresses the BSA row. Only emptiness is tested, never
                ' the text of callFrom.
                If callFrom = "" Then
                    sbPrint.AppendLine(IIf(Val(dtRow("BSA")) <> 0, "<tr><td >BSA</td><td>  <b> " & dtRow("BSA") & " m<sup>2</sup> </b></td></tr>", ""))
                End If
                ' HR is checked and printed separately from Pulse, so a row can show both.
                If Not IsDBNull(dtRow("HR")) AndAlso Val(dtRow("HR")) > 0 AndAlso Val(dtRow("HR_PANIC_MIN")) > 0 AndAlso Val(dtRow("HR_PANIC_MAX")) > 0 Then

                    If Val(dtRow("HR")) < Val(dtRow("HR_PANIC_MIN")) Or Val(dtRow("HR")) > Val(dtRow("HR_PANIC_MAX")) Then
                        sbPrint.AppendLine(IIf(Val(dtRow("HR")) <> 0, "<tr><td >HR</td><td style='color:red;'>  <b> " & dtRow("HR") & "/min </b></td></tr>", ""))
                    Else
                        sbPrint.AppendLine(IIf(Val(dtRow("HR")) <> 0, "<tr><td >HR</td><td>  <b> " & dtRow("HR") & "/min </b></td></tr>", ""))
                    End If

                Else
                    sbPrint.AppendLine(IIf(Val(dtRow("HR")) <> 0, "<tr><td >HR</td><td>  <b> " & dtRow("HR") & "/min </b></td></tr>", ""))
                End If

                ' The head-circumference bounds are read from the HEADC_PANIC_MIN and
                ' HEADC_PANIC_MAX columns.
                If Not IsDBNull(dtRow("HEADC")) AndAlso Val(dtRow("HEADC")) > 0 AndAlso Val(dtRow("HEADC_PANIC_MIN")) > 0 AndAlso Val(dtRow("HEADC_PANIC_MAX")) > 0 Then

                    If Val(dtRow("HEADC")) < Val(dtRow("HEADC_PANIC_MIN")) Or Val(dtRow("HEADC")) > Val(dtRow("HEADC_PANIC_MAX")) Then
                        sbPrint.AppendLine(IIf(Val(dtRow("HEADC")) <> 0, "<tr><td >Head Circum</td><td style='color:red;'>  <b> " & dtRow("HEADC") & " cm </b></td></tr>", ""))
                    Else
                        sbPrint.AppendLine(IIf(Val(dtRow("HEADC")) <> 0, "<tr><td >Head Circum</td><td>  <b> " & dtRow("HEADC") & " cm </b></td></tr>", ""))
                    End If

                Else
                    sbPrint.AppendLine(IIf(Val(dtRow("HEADC")) <> 0, "<tr><td >Head Circum</td><td>  <b> " & dtRow("HEADC") & " cm </b></td></tr>", ""))
                End If

                ' Birth weight is shown in kg, and its bounds come from the BIRTHWEIGHT_PANIC
                ' columns.
                If Not IsDBNull(dtRow("BIRTHWEIGHT")) AndAlso Val(dtRow("BIRTHWEIGHT")) > 0 AndAlso Val(dtRow("BIRTHWEIGHT_PANIC_MIN")) > 0 AndAlso Val(dtRow("BIRTHWEIGHT_PANIC_MAX")) > 0 Then

                    If Val(dtRow("BIRTHWEIGHT")) < Val(dtRow("BIRTHWEIGHT_PANIC_MIN")) Or Val(dtRow("BIRTHWEIGHT")) > Val(dtRow("BIRTHWEIGHT_PANIC_MAX")) Then
                        sbPrint.AppendLine(IIf(Val(dtRow("BIRTHWEIGHT")) <> 0, "<tr><td >Birth Weight</td><td style='color:red;'>  <b> " & dtRow("BIRTHWEIGHT") & " kg </b></td></tr>", ""))
                    Else
                        sbPrint.AppendLine(IIf(Val(dtRow("BIRTHWEIGHT")) <> 0, "<tr><td >Birth Weight</td><td>  <b> " & dtRow("BIRTHWEIGHT") & " kg </b></td></tr>", ""))
                    End If

                Else
                    sbPrint.AppendLine(IIf(Val(dtRow("BIRTHWEIGHT")) <> 0, "<tr><td >Birth Weight</td><td>  <b> " & dtRow("BIRTHWEIGHT") & " kg </b></td></tr>", ""))
                End If
                ' The same non-empty callFrom that hides BSA also skips the whole
                ' waist-circumference block, range check included.
                If callFrom = "" Then
                    If Not IsDBNull(dtRow("WAISTC")) AndAlso Val(dtRow("WAISTC")) > 0 AndAlso Val(dtRow("WAISTC_PANIC_MIN")) > 0 AndAlso Val(dtRow("WAISTC_PANIC_MAX")) > 0 Then
                        If Val(dtRow("WAISTC")) < Val(dtRow("WAISTC_PANIC_MIN")) Or Val(dtRow("WAISTC")) > Val(dtRow("WAISTC_PANIC_MAX")) Then
                            sbPrint.AppendLine(IIf(Val(dtRow("WAISTC")) <> 0, "<tr><td >Waist Circum</td><td style='color:red;'>  <b> " & dtRow("WAISTC") & " cm </b></td></tr>", ""))

                        Else
                            sbPrint.AppendLine(IIf(Val(dtRow("WAISTC")) <> 0, "<tr><td >Waist Circum</td><td>  <b> " & dtRow("WAISTC") & " cm </b></td></tr>", ""))
                        End If

                    Else
                        sbPrint.AppendLine(IIf(Val(dtRow("WAISTC")) <> 0, "<tr><td >Waist Circum</td><td>  <b> " & dtRow("WAISTC") & " cm </b></td></tr>", ""))
                    End If

                End If

                ' Hip circumference follows the standard pattern, and it prints whatever callFrom
                ' holds.
                If Not IsDBNull(dtRow("HIPC")) AndAlso Val(dtRow("HIPC")) > 0 AndAlso Val(dtRow("HIPC_PANIC_MIN")) > 0 AndAlso Val(dtRow("HIPC_PANIC_MAX")) > 0 Then

                    If Val(dtRow("HIPC")) < Val(dtRow("HIPC_PANIC_MIN")) Or Val(dtRow("HIPC")) > Val(dtRow("HIPC_PANIC_MAX")) Then
                        sbPrint.AppendLine(IIf(Val(dtRow("HIPC")) <> 0, "<tr><td >Hip Circum</td><td style='color:red;'>  <b> " & dtRow("HIPC") & " cm </b></td></tr>", ""))
                    Else
                        sbPrint.AppendLine(IIf(Val(dtRow("HIPC")) <> 0, "<tr><td >Hip Circum</td><td>  <b> " & dtRow("HIPC") & " cm </b></td></tr>", ""))
                    End If

                Else
                    sbPrint.AppendLine(IIf(Val(dtRow("HIPC")) <> 0, "<tr><td >Hip Circum</td><td>  <b> " & dtRow("HIPC") & " cm </b></td></tr>", ""))
                End If
                ' The value column is MIDARMC, but the bound columns are MIDARM_PANIC_MIN and
                ' MIDARM_PANIC_MAX, without the C. All three names must match the row's columns as
                ' written.
                If Not IsDBNull(dtRow("MIDARMC")) AndAlso Val(dtRow("MIDARMC")) > 0 AndAlso Val(dtRow("MIDARM_PANIC_MIN")) > 0 AndAlso Val(dtRow("MIDARM_PANIC_MAX")) > 0 Then

                    If Val(dtRow("MIDARMC")) < Val(dtRow("MIDARM_PANIC_MIN")) Or Val(dtRow("MIDARMC")) > Val(dtRow("MIDARM_PANIC_MAX")) Then
                        sbPrint.AppendLine(IIf(Val(dtRow("MIDARMC")) <> 0, "<tr><td >Mid-Arm Circum</td><td style='color:red;'>  <b> " & dtRow("MIDARMC") & " cm </b></td></tr>", ""))
                    Else
                        sbPrint.AppendLine(IIf(Val(dtRow("MIDARMC")) <> 0, "<tr><td >Mid-Arm Circum</td><td>  <b> " & dtRow("MIDARMC") & " cm </b></td></tr>", ""))
                    End If

                Else
                    sbPrint.AppendLine(IIf(Val(dtRow("MIDARMC")) <> 0, "<tr><td >Mid-Arm Circum</td><td>  <b> " & dtRow("MIDARMC") & " cm </b></td></tr>", ""))
                End If

                ' The head-neck circumference bounds use the HEADNECKC_PANIC prefix.
                If Not IsDBNull(dtRow("HEADNECKC")) AndAlso Val(dtRow("HEADNECKC")) > 0 AndAlso Val(dtRow("HEADNECKC_PANIC_MIN")) > 0 AndAlso Val(dtRow("HEADNECKC_PANIC_MAX")) > 0 Then

                    If Val(dtRow("HEADNECKC")) < Val(dtRow("HEADNECKC_PANIC_MIN")) Or Val(dtRow("HEADNECKC")) > Val(dtRow("HEADNECKC_PANIC_MAX")) Then
                        sbPrint.AppendLine(IIf(Val(dtRow("HEADNECKC")) <> 0, "<tr><td >Head Neck Circum</td><td style='color:red;'>  <b> " & dtRow("HEADNECKC") & " cm </b></td></tr>", ""))
                    Else
                        sbPrint.AppendLine(IIf(Val(dtRow("HEADNECKC")) <> 0, "<tr><td >Head Neck Circum</td><td>  <b> " & dtRow("HEADNECKC") & " cm </b></td></tr>", ""))
                    End If

                Else
                    sbPrint.AppendLine(IIf(Val(dtRow("HEADNECKC")) <> 0, "<tr><td >Head Neck Circum</td><td>  <b> " & dtRow("HEADNECKC") & " cm </b></td></tr>", ""))
                End If

                ' Example: SPO2 88 with bounds 92–100 turns red, while a reading of exactly 100
                ' stays plain because the upper bound is exclusive.
                If Not IsDBNull(dtRow("SPO2")) AndAlso Val(dtRow("SPO2")) > 0 AndAlso Val(dtRow("SPO2_PANIC_MIN")) > 0 AndAlso Val(dtRow("SPO2_PANIC_MAX")) > 0 Then

                    If Val(dtRow("SPO2")) < Val(dtRow("SPO2_PANIC_MIN")) Or Val(dtRow("SPO2")) > Val(dtRow("SPO2_PANIC_MAX")) Then
                        sbPrint.AppendLine(IIf(Val(dtRow("SPO2")) <> 0, "<tr><td >SpO<sub>2</sub></td><td style='color:red;'>  <b> " & dtRow("SPO2") & " % </b></td></tr>", ""))
                    Else
                        sbPrint.AppendLine(IIf(Val(dtRow("SPO2")) <> 0, "<tr><td >SpO<sub>2</sub></td><td>  <b> " & dtRow("SPO2") & " % </b></td></tr>", ""))
                    End If

                Else
                    sbPrint.AppendLine(IIf(Val(dtRow("SPO2")) <> 0, "<tr><td >SpO<sub>2</sub></td><td>  <b> " & dtRow("SPO2") & " % </b></td></tr>", ""))
                End If

                ' CRT is shown in seconds. Its markup has no space after `<b>`, unlike most of the
                ' other rows.
                If Not IsDBNull(dtRow("CRT")) AndAlso Val(dtRow("CRT")) > 0 AndAlso Val(dtRow("CRT_PANIC_MIN")) > 0 AndAlso Val(dtRow("CRT_PANIC_MAX")) > 0 Then

                    If Val(dtRow("CRT")) < Val(dtRow("CRT_PANIC_MIN")) Or Val(dtRow("CRT")) > Val(dtRow("CRT_PANIC_MAX")) Then
                        sbPrint.AppendLine(IIf(Val(dtRow("CRT")) <> 0, "<tr><td >CRT</td><td style='color:red;'>  <b>" & dtRow("CRT") & " sec </b></td></tr>", ""))
                    Else
                        sbPrint.AppendLine(IIf(Val(dtRow("CRT")) <> 0, "<tr><td >CRT</td><td>  <b>" & dtRow("CRT") & " sec </b></td></tr>", ""))
                    End If

                Else
                    sbPrint.AppendLine(IIf(Val(dtRow("CRT")) <> 0, "<tr><td >CRT</td><td>  <b>" & dtRow("CRT") & " sec </b></td></tr>", ""))
                End If


                ' The reading column is BGLEVEL, but its bounds are BLOODGLUCOSE_PANIC_MIN and
                ' BLOODGLUCOSE_PANIC_MAX.
                If Not IsDBNull(dtRow("BGLEVEL")) AndAlso Val(dtRow("BGLEVEL")) > 0 AndAlso Val(dtRow("BLOODGLUCOSE_PANIC_MIN")) > 0 AndAlso Val(dtRow("BLOODGLUCOSE_PANIC_MAX")) > 0 Then

                    If Val(dtRow("BGLEVEL")) < Val(dtRow("BLOODGLUCOSE_PANIC_MIN")) Or Val(dtRow("BGLEVEL")) > Val(dtRow("BLOODGLUCOSE_PANIC_MAX")) Then
                        sbPrint.AppendLine(IIf(Val(dtRow("BGLEVEL")) <> 0, "<tr><td >BG Level</td><td style='color:red;'>  <b>" & dtRow("BGLEVEL") & " mg/dl </b></td></tr>", ""))
                    Else
                        sbPrint.AppendLine(IIf(Val(dtRow("BGLEVEL")) <> 0, "<tr><td >BG Level</td><td>  <b>" & dtRow("BGLEVEL") & " mg/dl </b></td></tr>", ""))
                    End If

                Else
                    sbPrint.AppendLine(IIf(Val(dtRow("BGLEVEL")) <> 0, "<tr><td >BG Level</td><td>  <b>" & dtRow("BGLEVEL") & " mg/dl </b></td></tr>", ""))
                End If


                ' Pain score follows the same gate, so a score of 0 produces no row at all.
                If Not IsDBNull(dtRow("PAINSCORE")) AndAlso Val(dtRow("PAINSCORE")) > 0 AndAlso Val(dtRow("PAINSCORE_PANIC_MIN")) > 0 AndAlso Val(dtRow("PAINSCORE_PANIC_MAX")) > 0 Then
                    If Val(dtRow("PAINSCORE")) < Val(dtRow("PAINSCORE_PANIC_MIN")) Or Val(dtRow("PAINSCORE")) > Val(dtRow("PAINSCORE_PANIC_MAX")) Then
                        ' The `"0"` format rounds only the displayed value to a whole number,
                        ' while the comparison above uses the unrounded Val. For example, 3.6 is
                        ' tested as 3.6 but shown as 4.
                        sbPrint.AppendLine(IIf(Val(dtRow("PAINSCORE")) <> 0, "<tr><td >Pain Score</td><td style='color:red;'>  <b>" & Format(dtRow("PAINSCORE"), "0") & " </b></td></tr>", ""))
                    Else
                        sbPrint.AppendLine(IIf(Val(dtRow("PAINSCORE")) <> 0, "<tr><td >Pain Score</td><td>  <b>" & Format(dtRow("PAINSCORE"), "0") & " </b></td></tr>", ""))
                    End If
                Else
                    sbPrint.AppendLine(IIf(Val(dtRow("PAINSCORE")) <> 0, "<tr><td >Pain Score</td><td>  <b>" & Format(dtRow("PAINSCORE"), "0") & " </b></td></tr>", ""))
                End If

                ' The EWS bounds use the VNN_EWSPANIC_MIN and VNN_EWSPANIC_MAX columns, which
                ' follow a different naming scheme from the other bounds.
                If Not IsDBNull(dtRow("EWS")) AndAlso Val(dtRow("EWS")) > 0 AndAlso Val(dtRow("VNN_EWSPANIC_MIN")) > 0 AndAlso Val(dtRow("VNN_EWSPANIC_MAX")) > 0 Then
                    If Val(dtRow("EWS")) < Val(dtRow("VNN_EWSPANIC_MIN")) Or Val(dtRow("EWS")) > Val(dtRow("VNN_EWSPANIC_MAX")) Then
                        sbPrint.AppendLine(IIf(Val(dtRow("EWS")) <> 0, "<tr><td >EWS<sub></sub></td><td style='color:red;'>  <b> " & dtRow("EWS") & " </b></td></tr>", ""))
                    Else
                        sbPrint.AppendLine(IIf(Val(dtRow("EWS")) <> 0, "<tr><td >EWS<sub></sub></td><td>  <b> " & dtRow("EWS") & " </b></td></tr>", ""))
                    End If
                Else
                    sbPrint.AppendLine(IIf(Val(dtRow("EWS")) <> 0, "<tr><td >EWS<sub></sub></td><td>  <b> " & dtRow("EWS") & " </b></td></tr>", ""))
                End If
                ' Rows come out in the fixed order of the checks above, each ending with the
                ' newline that AppendLine adds. Zero-valued vitals add only an empty line.
                Return sbPrint.ToString()
            Else
                ' A null row gives an empty string, after the hospital settings have already been
                ' read.
                Return ""
            End If
        Catch ex As Exception
            ' The exception message is saved with the method name from reflection and the current
            ' request's raw URL; the exception is not rethrown.
            genFunction.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl)

            ' Callers get the same empty string here as for a null row, so a failure cannot be
            ' told apart from having no vitals to show.
            Return ""
        End Try
    End Function

#End Region

End Class
