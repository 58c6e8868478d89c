' Fills an HTML report template by replacing bracketed placeholders such as "[PatientName]" or
' "[Vital Signs]" with data for one outpatient visit, and returns the finished string. The
' consultation record is loaded first because its key, insurance serial, visit date and free-text
' fields feed most later sections. Patient, print-time, hospital and doctor tokens are replaced
' directly from single rows. The diagnosis, prescription, vitals, allergy and complaint tokens are
' only looked up when the template contains them, and each is expanded into a generated HTML table
' built in the shared tempString buffer. Any exception is logged, and the template is returned
' with whatever replacements had been made up to that point.
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports System.Linq

Partial Public Class EMRIPDynamicPageGenerationBLL
    ''' <summary>
    ''' Purpose: This Function added to Convert the Place Holder as a Data 
    ''' Input   : string,DataTable,string,string ,string
    ''' Output  :string
    ''' </summary>
    Public Function getCovertedData(ByVal _sdata As String, ByVal _dtPatDetails As DataTable, ByVal _Ptno As String, ByVal _VisitNo As String, ByVal _DoCode As String) As String
        ' All helper business objects are created before the Try block. Some of them, such as the
        ' prescription and EMR item objects, are only used when their placeholder is present in
        ' the template.
        Dim objGenFun As New ClassDbFunctions
        Dim obiDiag As New DiagnosisBLL
        Dim objOpConsultDto As New OpConsultDto
        Dim objOpConsult As New OpConsultBLL
        Dim objHospitalInfo As New HospitalBLL
        Dim objprescbll As New PrescriptionBLL 'PrescriptionBLL
        Dim objEmrItemBll As New EMRItemBLL
        Dim objDoc As New DoctorBLL
        Dim objDocDto As New DoctorDto
        Dim hospsettings As New HospitalSettingsDto
        Dim settings As New SettingsBLL
        Dim dt As New DataTable
        Dim objcriteria As New Criteria
        ' One shared buffer is used for every generated section. It is reset to "" before each
        ' section, so a section's HTML never carries into the next one, and an empty buffer means
        ' the section produced nothing.
        Dim tempString As String = ""
        Dim drow As DataRow
        Dim period As String = ""
        Dim tempval As Boolean = False
        Dim isSecDia As Boolean = False
        ' Running row number for the prescription table. It is only incremented inside that loop
        ' and starts at 0, so the first medicine is numbered 1.
        Dim iSrNo As Integer = 0
        Dim Dosage As Double = 0
        Try
            Dim VisitKey As Long
            Dim strPatAge As String
            ' The consultation must be loaded before anything else. Its OpnKey (VisitKey) drives
            ' the diagnosis, prescription and complaint queries. InsuranceSlNo gates the insurance
            ' block, VisitDate selects the vitals, and the OtherDiagnosis, OtherAllergy,
            ' Complaints and exam text fields are fallbacks when no structured rows exist.
            objOpConsultDto = objOpConsult.GetOpConsultation(_VisitNo, _PtNo, _DoCode, "N")
            VisitKey = objOpConsultDto.OpnKey
            ' Every patient-level placeholder is handled only when the caller passes at least one
            ' patient row, and only row 0 is read. With an empty table these tokens stay in the
            ' template unchanged.
            If _dtPatDetails.Rows.Count > 0 Then
                'Patient Age
                If _dtPatDetails.Rows(0).Item("PTN_YEARAGE") > 0 Then
                    ' The age text is built from whichever of the year, month and day parts are
                    ' positive, joined by ", ". For example, 2 years, 3 months and 0 days gives "2
                    ' Years, 3 Months". If no part is positive, strPatAge is never assigned and
                    ' stays Nothing.
                    strPatAge = _dtPatDetails.Rows(0).Item("PTN_YEARAGE") & " Years"
                End If
                If _dtPatDetails.Rows(0).Item("PTN_MONTHAGE") > 0 Then
                    ' Comparing a Nothing string with "" is True in VB, so the separator is only
                    ' added once an earlier part has been written.
                    If strPatAge <> "" Then
                        strPatAge = strPatAge & ", "
                    End If
                    strPatAge = strPatAge & _dtPatDetails.Rows(0).Item("PTN_MONTHAGE") & " Months"
                End If
                If _dtPatDetails.Rows(0).Item("PTN_DAYAGE") > 0 Then
                    If strPatAge <> "" Then
                        strPatAge = strPatAge & ", "
                    End If
                    strPatAge = strPatAge & _dtPatDetails.Rows(0).Item("PTN_DAYAGE") & " Days"
                End If
                'Patient basic Info
                _sdata = _sdata.Replace("[Patient#]", _dtPatDetails.Rows(0).Item("PT_NO"))
                ' Dots are stripped from the title, then ". " and the name are appended, and the
                ' whole string is proper-cased before HTML-encoding. For example, title "MR." with
                ' name "SAMPLE NAME" becomes "Mr. Sample Name".
                _sdata = _sdata.Replace("[PatientName]", HttpUtility.HtmlEncode(StrConv(_dtPatDetails.Rows(0).Item("PTC_TITLE").ToString.Replace(".", "") & ". " & _dtPatDetails.Rows(0).Item("PTC_PTNAME"), VbStrConv.ProperCase)))
                ' When strPatAge is still Nothing, String.Replace removes the "[Age#]" token
                ' instead of inserting text.
                _sdata = _sdata.Replace("[Age#]", strPatAge)
                'Patient Consult gender changes
                _sdata = _sdata.Replace("[Gender]", GetGender(_dtPatDetails.Rows(0).Item("PTC_SEX")))
                ' The date of birth is only substituted when the column is not DBNull. Otherwise
                ' the "[Date Of Birth]" token is left in the output as is.
                If IsDBNull(_dtPatDetails.Rows(0).Item("PTD_DOB")) = False Then
                    _sdata = _sdata.Replace("[Date Of Birth]", CType(objGenFun.GetDateString(CDate(_dtPatDetails.Rows(0).Item("PTD_DOB")), "dd/MM/yyyy"), String))
                End If
                ' Free-text patient fields are HTML-encoded, so characters such as < or & stored
                ' in the record show as text and are not read as markup.
                _sdata = _sdata.Replace("[Marital Status]", HttpUtility.HtmlEncode(_dtPatDetails.Rows(0).Item("MarritalStatus").ToString))
                _sdata = _sdata.Replace("[Occupation]", HttpUtility.HtmlEncode(_dtPatDetails.Rows(0).Item("Occupation").ToString))
                _sdata = _sdata.Replace("[Religion]", HttpUtility.HtmlEncode(_dtPatDetails.Rows(0).Item("Religion").ToString))
                _sdata = _sdata.Replace("[Mobile]", HttpUtility.HtmlEncode(_dtPatDetails.Rows(0).Item("PTC_MOBILE").ToString))
                _sdata = _sdata.Replace("[Email]", HttpUtility.HtmlEncode(_dtPatDetails.Rows(0).Item("PTC_EMAIL").ToString))
                ' The three local address lines are each encoded separately and joined with <br/>
                ' tags, so the address always spans three lines, even when some of them are empty.
                _sdata = _sdata.Replace("[Address]", HttpUtility.HtmlEncode(_dtPatDetails.Rows(0).Item("PTC_LOADD1").ToString) & "<br/>" & HttpUtility.HtmlEncode(_dtPatDetails.Rows(0).Item("PTC_LOADD2").ToString) & "<br/>" & HttpUtility.HtmlEncode(_dtPatDetails.Rows(0).Item("PTC_LOADD3").ToString))
                _sdata = _sdata.Replace("[Nationality]", HttpUtility.HtmlEncode(_dtPatDetails.Rows(0).Item("PTC_Nationality").ToString))

                'If patient is got Insurance
                If objOpConsultDto.InsuranceSlNo <> "" Then
                    Dim dtInsu As New DataTable
                    Dim objInsubll As New InsuranceBLL
                    dtInsu = objInsubll.LoadInsuranceDetails(_dtPatDetails.Rows(0).Item("PT_NO").ToString, objOpConsultDto.InsuranceSlNo)
                    If dtInsu.Rows.Count > 0 Then
                        ' The TPA name is shown when present, and the insurance company otherwise.
                        ' Because IIf evaluates both branches, both columns must exist in the
                        ' result even though only one is used.
                        _sdata = _sdata.Replace("[Insurance]", IIf(IsDBNull(dtInsu.Rows(0).Item("TPANAME")) = False, dtInsu.Rows(0).Item("TPANAME"), dtInsu.Rows(0).Item("INSCOMPANY")))
                        _sdata = _sdata.Replace("[Card NO.]", IIf(IsDBNull(dtInsu.Rows(0).Item("INC_MEMBERID")) = False, dtInsu.Rows(0).Item("INC_MEMBERID"), ""))
                        _sdata = _sdata.Replace("[Policy NO.]", IIf(IsDBNull(dtInsu.Rows(0).Item("INS_POLICYNO")) = False, dtInsu.Rows(0).Item("INS_POLICYNO"), ""))
                        ' The deduction falls back in order: the amount column, then the
                        ' percentage column, then the text "0". For example, a null amount with a
                        ' percentage of 10 gives "10".
                        _sdata = _sdata.Replace("[Deduction]", IIf(IsDBNull(dtInsu.Rows(0).Item("OP_DEDUCTAMT")) = False, dtInsu.Rows(0).Item("OP_DEDUCTAMT"), IIf(IsDBNull(dtInsu.Rows(0).Item("OPN_DEDUCTPER")) = False, dtInsu.Rows(0).Item("OPN_DEDUCTPER"), "0")))
                        _sdata = _sdata.Replace("[Insurance Expiry Date]", IIf(IsDBNull(dtInsu.Rows(0).Item("IND_PTO")) = False, dtInsu.Rows(0).Item("IND_PTO"), ""))
                    End If
                End If

                'Appointment time
                Dim objAppntBll As New AppointmentBLL
                Dim dtAppntinfo As New DataTable
                ' The appointment time is only looked up when the patient row has a booking
                ' serial. Every path through this block replaces "[Appointment Time]", using ""
                ' when there is no booking or no matching appointment.
                If _dtPatDetails.Rows(0).Item("BK_SLNO").ToString <> "" Then
                    Dim iSlNo As Long
                    ' The booking serial text is implicitly converted to Long. Non-numeric text
                    ' raises an exception that lands in the Catch block, which stops all further
                    ' replacement.
                    iSlNo = _dtPatDetails.Rows(0).Item("BK_SLNO").ToString
                    ' The hospital code comes from the current ASP.NET session, so this path needs
                    ' an HTTP request context with "HoCode" set.
                    dtAppntinfo = objAppntBll.GetAppointmentInfo("" & iSlNo & "", "" & HttpContext.Current.Session("HoCode").ToString & "", "", "S")
                    If dtAppntinfo.Rows.Count > 0 Then
                        _sdata = _sdata.Replace("[Appointment Time]", IIf(dtAppntinfo.Rows(0).Item("AppnTime").ToString <> "", dtAppntinfo.Rows(0).Item("AppnTime").ToString, ""))
                    Else
                        _sdata = _sdata.Replace("[Appointment Time]", "")
                    End If
                Else
                    _sdata = _sdata.Replace("[Appointment Time]", "")
                End If
                ' These IIf calls return the column text when it is non-empty and "" otherwise,
                ' which gives the same result as using ToString directly.
                _sdata = _sdata.Replace("[Patient Registered Date]", IIf(_dtPatDetails.Rows(0).Item("RegDate").ToString <> "", _dtPatDetails.Rows(0).Item("RegDate").ToString, ""))
                _sdata = _sdata.Replace("[Company]", HttpUtility.HtmlEncode(_dtPatDetails.Rows(0).Item("ORGANISATION").ToString))
                ' "[Visit NO.]" is filled from the visit number passed in, not from the
                ' consultation record.
                _sdata = _sdata.Replace("[Visit NO.]", IIf(_VisitNo <> Nothing, _VisitNo, ""))
                ' The emergency contact token reuses the patient's mobile number column. No
                ' separate contact field is read.
                _sdata = _sdata.Replace("[Emergency Contact]", IIf(_dtPatDetails.Rows(0).Item("PTC_MOBILE").ToString <> "", _dtPatDetails.Rows(0).Item("PTC_MOBILE").ToString, ""))
                _sdata = _sdata.Replace("[Emirates ID]", IIf(_dtPatDetails.Rows(0).Item("PTC_CIVILCARDNO").ToString <> "", _dtPatDetails.Rows(0).Item("PTC_CIVILCARDNO").ToString, ""))
                _sdata = _sdata.Replace("[Passport NO.]", IIf(_dtPatDetails.Rows(0).Item("PassportNo").ToString <> "", _dtPatDetails.Rows(0).Item("PassportNo").ToString, ""))
                _sdata = _sdata.Replace("[Issues Place]", HttpUtility.HtmlEncode(_dtPatDetails.Rows(0).Item("PassportIssuePlace").ToString))
                _sdata = _sdata.Replace("[Passport Expiry Date]", IIf(_dtPatDetails.Rows(0).Item("PassportExpiry").ToString <> "", _dtPatDetails.Rows(0).Item("PassportExpiry").ToString, ""))

            End If
            ' Print date and time come from the server clock at the moment of conversion. They are
            ' replaced whether or not patient rows were supplied.
            _sdata = _sdata.Replace("[Print Date]", objGenFun.GetDateString(Date.Now, "dd/MM/yyyy"))
            ' The "hh" and "tt" pattern gives a 12-hour time with an AM/PM marker, for example
            ' "02:05:09 PM" for five past two in the afternoon.
            _sdata = _sdata.Replace("[Print Time]", objGenFun.GetDateString(Date.Now, "hh:mm:ss tt"))
            'Hospital Basic Info
            _dtPatDetails = objHospitalInfo.RetrieveAsDt()
            If _dtPatDetails.Rows.Count > 0 Then
                _sdata = _sdata.Replace("[Hospital Name]", _dtPatDetails.Rows(0).Item("HospitalName").ToString)
                ' The four hospital address lines are joined with <br/> and inserted without HTML
                ' encoding.
                _sdata = _sdata.Replace("[Hospital Address]", _dtPatDetails.Rows(0).Item("HospitalAddress1").ToString & "<br/>" & _dtPatDetails.Rows(0).Item("HospitalAddress2").ToString & "<br/>" & _dtPatDetails.Rows(0).Item("HospitalAddress3").ToString & "<br/>" & _dtPatDetails.Rows(0).Item("HospitalAddress4").ToString)
                _sdata = _sdata.Replace("[Hospital Email]", _dtPatDetails.Rows(0).Item("HospitalEmail").ToString)
            End If
            'Doctor info
            If _DoCode.Trim <> "" Then
                objcriteria.Clear()
                objcriteria.Add("DoCode", "=", _DoCode, "")
                ' The criteria filter by exact doctor code, and ElementAtOrDefault(0) returns the
                ' first match or Nothing when none is found.
                objDocDto = objDoc.Retrieve(objcriteria).ElementAtOrDefault(0)
                ' All four doctor tokens are replaced only when a doctor was found and has a name.
                ' Otherwise they remain in the template.
                If objDocDto IsNot Nothing AndAlso IsNothing(objDocDto.DocName) = False Then
                    _sdata = _sdata.Replace("[DoctorName]", objDocDto.DocName)
                    _sdata = _sdata.Replace("[Qualification]", objDocDto.DocQualification)
                    _sdata = _sdata.Replace("[Speciality]", objDocDto.Speciality)
                    _sdata = _sdata.Replace("[Doctor Registraion No]", objDocDto.DocRegNo)
                End If
            End If
            'Diagnosis
            tempString = ""
            ' Diagnosis rows are only fetched when the template contains the token, which avoids a
            ' database call for templates that do not show diagnoses.
            If _sdata.IndexOf("[Diagnosis]") >= 0 Then
                dt = obiDiag.LoadDiagnosis(_PtNo, VisitKey, "", "")
                ' The table and its heading are opened when there are coded diagnoses or a
                ' non-blank free-text diagnosis. The same test at the closing step keeps the
                ' opening and closing tags paired.
                If dt.Rows.Count > 0 Or objOpConsultDto.OtherDiagnosis.Trim.Length > 0 Then
                    tempString += " <table class='TableData' style='width:100%;'>"
                    tempString += " <tr><td  class='PrintSubTitle'>Diagnosis</td><td>&nbsp;</td></tr>"
                End If
                ' Sorting ascending by ICD_LEVEL puts principal (level 1) rows first, so the
                ' "Secondary Diagnosis" label appears below them.
                For Each drow In dt.Select("", "ICD_LEVEL")
                    tempString += "     <tr>"
                    ' Every level 1 row is labelled principal. Only the first level 2 row gets the
                    ' secondary label, and all later rows get a blank label cell. For example,
                    ' levels 1,2,2,3 give Principal, Secondary, blank, blank.
                    If drow("ICD_LEVEL") = 2 And Not isSecDia Then
                        isSecDia = True
                        tempString += "    <td style='width:15%;' >Secondary Diagnosis </td>"
                    ElseIf drow("ICD_LEVEL") = 1 Then
                        tempString += "    <td>Principal Diagnosis </td>"
                    Else
                        tempString += "    <td>&nbsp;</td>"
                    End If
                    ' Each row shows the ICD code in bold, then " - ", then the description, both
                    ' HTML-encoded.
                    tempString += " <td style='white-space:normal;'><b>" & HttpUtility.HtmlEncode(drow("ICD_CODE").ToString) & "</b> - " & HttpUtility.HtmlEncode(drow("ICD_DESC").ToString) & "</td></tr>"
                Next
                If dt.Rows.Count > 0 Or objOpConsultDto.OtherDiagnosis.Trim.Length > 0 Then
                    ' The free-text diagnosis is added as a final "Other Diagnosis" row, after all
                    ' coded rows.
                    If objOpConsultDto.OtherDiagnosis.Trim.Length > 0 Then
                        tempString += "     <tr>"
                        tempString += "    <td style='width:15%;' >Other Diagnosis </td>"
                        tempString += " <td style='white-space:normal;'> " & HttpUtility.HtmlEncode(objOpConsultDto.OtherDiagnosis.Trim) & "</td></tr>"
                    End If
                    tempString += " </table>"
                End If
                ' When nothing was built, the token is removed so no placeholder text is printed.
                If tempString <> "" Then
                    _sdata = _sdata.Replace("[Diagnosis]", tempString)
                Else
                    _sdata = _sdata.Replace("[Diagnosis]", "")
                End If
            End If
            'Prescription
            tempString = ""
            ' The prescription table is built only when the template asks for it.
            If _sdata.IndexOf("[Prescription]") >= 0 Then
                ' Prescriptions are loaded only for a positive consultation key. Otherwise no new
                ' prescription data is fetched.
                If Val(VisitKey) > 0 Then
                    dt = objprescbll.LoadPrescription(VisitKey, "N", "", "", "")
                End If
                ' The header row and the closing tag are only written when rows exist, so an empty
                ' result removes the token entirely.
                If dt.Rows.Count > 0 Then
                    tempString += " <table class='TableData' style='width:100%;'>"
                    tempString += " <tr>"
                    tempString += " <th class='TableHead' align='left' style='width:2px;'>Sl#</th>"
                    tempString += " <th class='TableHead' align='left' >Medicine</th>"
                    tempString += " <th class='TableHead' align='left' >Strength</th>"
                    tempString += " <th class='TableHead' align='left' >Dosage</th>"
                    tempString += " <th class='TableHead' align='left'>Frequency</th>"
                    tempString += " <th class='TableHead' align='left'>Route</th>"
                    tempString += " <th class='TableHead' align='left'>Period</th>"
                    tempString += " <th class='TableHead' align='left'>Remarks</th>"
                    tempString += " </tr>"
                    ' Each medicine becomes one row with eight cells, in the same order as the
                    ' header columns above. Any change to one side must be matched on the other.
                    For Each drow In dt.Rows
                        iSrNo = iSrNo + 1
                        ' A null dosage shows as 0. Val also reads a leading number from text, so
                        ' "2.5 ml" would give 2.5.
                        If IsDBNull(drow("Dosage")) = False Then
                            Dosage = Val(drow("Dosage"))
                        Else
                            Dosage = 0
                        End If
                        tempString += " <tr>"
                        tempString += " <td class='TableData'>" & iSrNo & "</td>"
                        ' The generic name is shown first, with the brand in parentheses, both
                        ' proper-cased. For example, "paracetamol" and "PANADOL" give "Paracetamol
                        ' (Panadol)".
                        tempString += " <td class='TableData' style='white-space:pre-wrap;'>" & HttpUtility.HtmlEncode(StrConv(drow("GenericName"), VbStrConv.ProperCase) & " (" & StrConv(drow("MedicineName"), VbStrConv.ProperCase) & ")") & "</td>"
                        tempString += " <td class='TableData'>" & HttpUtility.HtmlEncode(drow("Strength").ToString) & "</td>"
                        ' The dosage number is followed by its unit of measure, proper-cased. A
                        ' null unit becomes "".
                        tempString += " <td class='TableData'>" & CStr(Dosage) & " " & HttpUtility.HtmlEncode(StrConv(IIf(IsDBNull(drow("UOM")), "", drow("UOM")), VbStrConv.ProperCase)) & "</td>"
                        tempString += " <td class='TableData'>" & HttpUtility.HtmlEncode(drow("Frequency").ToString) & "</td>"
                        tempString += " <td class='TableData'>" & HttpUtility.HtmlEncode(drow("Route").ToString) & "</td>"
                        ' The period cell joins the period value and its type description with a
                        ' space.
                        tempString += " <td class='TableData'>" & HttpUtility.HtmlEncode(drow("Period").ToString) & " " & HttpUtility.HtmlEncode(drow("PeriodTypeDesc").ToString) & "</td>"
                        If IsDBNull(drow("Remarks")) = False Then
                            ' The variable named period holds the proper-cased remarks text, or ""
                            ' when remarks are null.
                            period = StrConv(drow("Remarks"), VbStrConv.ProperCase)
                        Else
                            period = ""
                        End If
                        tempString += " <td class='TableData'>" & HttpUtility.HtmlEncode(period) & "</td>"
                        tempString += " </tr>"
                    Next
                    tempString += " </table>"
                End If
                If tempString <> "" Then
                    _sdata = _sdata.Replace("[Prescription]", tempString)
                Else
                    _sdata = _sdata.Replace("[Prescription]", "")
                End If
            End If
            'Vital Section
            tempString = ""
            ' The vitals block shows a single reading set, and only when the template contains the
            ' token.
            If _sdata.IndexOf("[Vital Signs]") >= 0 Then
                Dim objVbll As New VitalsBLL
                ' Hospital settings are read here only to decide whether temperatures are labelled
                ' F or C.
                hospsettings = settings.GetHospitalSettings()
                ' Vitals for the patient are retrieved around the consultation's visit date. The
                ' latest entry by ENT_DATE is then picked from them.
                dt = objVbll.RetrieveByVisitDate(_PtNo, 10, objOpConsultDto.VisitDate, "", "")
                Dim drVital As DataRow
                ' Sorting by ENT_DATE descending and taking FirstOrDefault yields the most recent
                ' reading, or Nothing when the query returned no rows.
                drVital = dt.Select("", "ENT_DATE desc").FirstOrDefault
                ' With no reading, the buffer stays "" and the token is later removed.
                If drVital Is Nothing = False Then
                    tempString += "<div style='width:90%;margin-left:3px;'>"
                    tempString += "<table class='TableData' style='width:100%;border:1px solid #999494;color:black;' id='tblVitals' >"

                    ' The timestamp of the chosen reading is shown in a banner row above the vital
                    ' columns.
                    tempString += "<tr><th colspan='18' style='background-color: #CFCFCF;padding: 5px;color: black;'>" & objGenFun.GetDateString(drVital.Item("ENT_DATE"), "dd/MM/yyyy hh:mm:ss tt") & "</th></tr>"
                    tempString += "<tr> "
                    '---Head

                    If Val(drVital.Item("TEMPERATURE")) <> 0 Then
                        tempString += "<th style='background-color: #E7E4E4;width:5%'>Temp.</th>"

                    End If
                    If Val(drVital.Item("PULSE")) <> 0 Then
                        tempString += "<th style='background-color: #E7E4E4;width:5%'>Pulse</th>"

                    End If
                    If Val(drVital.Item("RESPIRATION")) <> 0 Then
                        tempString += "<th style='background-color: #E7E4E4;width:5%'>Resp.</th>"

                    End If
                    ' The BP column is driven by SBP alone. A reading with a diastolic but no
                    ' systolic value gets no BP column.
                    If Val(drVital.Item("SBP")) <> 0 Then
                        tempString += "<th style='background-color: #E7E4E4;width:5%'>BP</th>"

                    End If
                    If Val(drVital.Item("WEIGHT")) <> 0 Then
                        tempString += "<th style='background-color: #E7E4E4;width:5%'>Weight</th>"

                    End If

                    If Val(drVital.Item("HEIGHT")) <> 0 Then
                        tempString += "<th style='background-color: #E7E4E4;width:5%'>Height</th>"

                    End If
                    If Val(drVital.Item("BMI")) <> 0 Then
                        tempString += "<th style='background-color: #E7E4E4;width:5%'>BMI</th>"

                    End If

                    If Val(drVital.Item("BSA")) <> 0 Then
                        tempString += "<th style='background-color: #E7E4E4;width:5%'>BSA</th>"

                    End If
                    If Val(drVital.Item("HR")) <> 0 Then
                        tempString += "<th style='background-color: #E7E4E4;width:5%'>HR</th>"

                    End If
                    If Val(drVital.Item("HEADC")) <> 0 Then
                        tempString += "<th style='background-color: #E7E4E4;width:5%'>Head Circ.</th>"

                    End If
                    If Val(drVital.Item("BIRTHWEIGHT")) <> 0 Then
                        tempString += "<th style='background-color: #E7E4E4;width:5%'>Birth Wt.</th>"

                    End If

                    If Val(drVital.Item("WAISTC")) <> 0 Then
                        tempString += "<th style='background-color: #E7E4E4;width:5%'>Waist Circ.</th>"

                    End If
                    If Val(drVital.Item("HIPC")) <> 0 Then
                        tempString += "<th style='background-color: #E7E4E4;width:5%'>Hip Circ.</th>"

                    End If
                    If Val(drVital.Item("MIDARMC")) <> 0 Then
                        tempString += "<th style='background-color: #E7E4E4;width:5%'>Mid-arm Circ.</th>"

                    End If
                    If Val(drVital.Item("HEADNECKC")) <> 0 Then
                        tempString += "<th style='background-color: #E7E4E4;width:5%'>Head Neck Circ.</th>"

                    End If
                    If Val(drVital.Item("SPO2")) <> 0 Then
                        ' <sub> is used so the header shows the subscript in SpO2.
                        tempString += "<th style='background-color: #E7E4E4;width:5%'>SpO<sub>2</sub></th>"

                    End If
                    If Val(drVital.Item("CRT")) <> 0 Then
                        tempString += "<th style='background-color: #E7E4E4;width:5%'>CRT</th>"

                    End If
                    If Val(drVital.Item("BGLEVEL")) <> 0 Then
                        tempString += "<th style='background-color: #E7E4E4;width:5%'>BG Level</th>"

                    End If
                    If Val(drVital.Item("PAINSCORE")) <> 0 Then
                        tempString += "<th style='background-color: #E7E4E4;width:5%'>Pain Score</th>"
                    End If
                    If Val(drVital.Item("EWS")) <> 0 Then
                        tempString += "<th style='background-color: #E7E4E4;width:5%'>EWS</th>"
                    End If

                    ' The header row ends here, and the matching value row follows.
                    tempString += "</tr> "
                    '---End Head 
                    tempString += "<tr> "
                    ' A value is coloured red only when it is positive, both panic limits are
                    ' positive, and the value is outside [min, max]. For example, with limits 35
                    ' and 38, a temperature of 39.2 is red. When either limit is 0 or missing, the
                    ' value is shown in normal colour.
                    If Not IsDBNull(drVital.Item("TEMPERATURE")) AndAlso Val(drVital.Item("TEMPERATURE")) > 0 AndAlso Val(drVital.Item("TEMP_PANIC_MIN")) > 0 AndAlso Val(drVital.Item("TEMP_PANIC_MAX")) > 0 Then
                        If Val(drVital.Item("TEMPERATURE")) < Val(drVital.Item("TEMP_PANIC_MIN")) Or Val(drVital.Item("TEMPERATURE")) > Val(drVital.Item("TEMP_PANIC_MAX")) Then
                            ' The unit suffix is F when the hospital's default temperature unit is
                            ' "F", and C for any other setting.
                            tempString += If(Val(drVital.Item("TEMPERATURE")) <> 0, "<td style='color:red;'> <b> " & drVital.Item("TEMPERATURE") & "<sup> O</sup>" & IIf(hospsettings.DefaultUnitOfTemp = "F", "F", "C") & " </b></td>", "")
                        Else
                            tempString += If(Val(drVital.Item("TEMPERATURE")) <> 0, "<td> <b> " & drVital.Item("TEMPERATURE") & "<sup> O</sup>" & IIf(hospsettings.DefaultUnitOfTemp = "F", "F", "C") & " </b></td>", "")
                        End If
                    Else
                        tempString += If(Val(drVital.Item("TEMPERATURE")) <> 0, "<td> <b> " & drVital.Item("TEMPERATURE") & "<sup> O</sup>" & IIf(hospsettings.DefaultUnitOfTemp = "F", "F", "C") & " </b></td>", "")
                    End If

                    ' Pulse uses the same red-outside-limits rule. For example, 130 with limits 50
                    ' and 120 is shown in red as "130/min".
                    If Not IsDBNull(drVital.Item("PULSE")) AndAlso Val(drVital.Item("PULSE")) > 0 AndAlso Val(drVital.Item("PULSE_PANIC_MIN")) > 0 AndAlso Val(drVital.Item("PULSE_PANIC_MAX")) > 0 Then
                        If Val(drVital.Item("PULSE")) < Val(drVital.Item("PULSE_PANIC_MIN")) Or Val(drVital.Item("PULSE")) > Val(drVital.Item("PULSE_PANIC_MAX")) Then
                            tempString += If(Val(drVital.Item("PULSE")) <> 0, "<td style='color:red;'>  <b> " & drVital.Item("PULSE") & "/min </b></td>", "")
                        Else
                            tempString += If(Val(drVital.Item("PULSE")) <> 0, "<td>  <b> " & drVital.Item("PULSE") & "/min </b></td>", "")
                        End If
                    Else
                        tempString += If(Val(drVital.Item("PULSE")) <> 0, "<td>  <b> " & drVital.Item("PULSE") & "/min </b></td>", "")
                    End If

                    If Not IsDBNull(drVital.Item("RESPIRATION")) AndAlso Val(drVital.Item("RESPIRATION")) > 0 AndAlso Val(drVital.Item("RESP_PANIC_MIN")) > 0 AndAlso Val(drVital.Item("RESP_PANIC_MAX")) > 0 Then
                        If Val(drVital.Item("RESPIRATION")) < Val(drVital.Item("RESP_PANIC_MIN")) Or Val(drVital.Item("RESPIRATION")) > Val(drVital.Item("RESP_PANIC_MAX")) Then
                            tempString += If(Val(drVital.Item("RESPIRATION")) <> 0, "<td style='color:red;'>  <b> " & drVital.Item("RESPIRATION") & "/min </b></td>", "")
                        Else
                            tempString += If(Val(drVital.Item("RESPIRATION")) <> 0, "<td>  <b> " & drVital.Item("RESPIRATION") & "/min </b></td>", "")
                        End If
                    Else
                        tempString += If(Val(drVital.Item("RESPIRATION")) <> 0, "<td>  <b> " & drVital.Item("RESPIRATION") & "/min </b></td>", "")
                    End If

                    ' These flags record whether systolic and diastolic each have a positive value
                    ' and positive panic limits, so each can be range-checked on its own.
                    Dim ib, id As Integer
                    If Not IsDBNull(drVital.Item("SBP")) AndAlso Val(drVital.Item("SBP")) > 0 AndAlso Val(drVital.Item("SBP_PANIC_MIN")) > 0 AndAlso Val(drVital.Item("SBP_PANIC_MAX")) > 0 Then
                        ib = 1
                    Else
                        ib = 0
                    End If
                    If Not IsDBNull(drVital.Item("DBP")) AndAlso Val(drVital.Item("DBP")) > 0 AndAlso Val(drVital.Item("DBP_PANIC_MIN")) > 0 AndAlso Val(drVital.Item("DBP_PANIC_MAX")) > 0 Then
                        id = 1
                    Else
                        id = 0
                    End If

                    If (ib = 1 Or id = 1) Then
                        ' The BP cell turns red when either checked component is outside its own
                        ' limits. For example, SBP 120 within 60 to 180 and DBP 110 above a 100
                        ' limit still gives a red "120-110 mm Hg".
                        If (ib = 1 AndAlso (Val(drVital.Item("SBP")) < Val(drVital.Item("SBP_PANIC_MIN")) Or Val(drVital.Item("SBP")) > Val(drVital.Item("SBP_PANIC_MAX")))) Or (id = 1 AndAlso (Val(drVital.Item("DBP")) < Val(drVital.Item("DBP_PANIC_MIN")) Or Val(drVital.Item("DBP")) > Val(drVital.Item("DBP_PANIC_MAX")))) Then
                            tempString += If(Val(drVital.Item("SBP")) <> 0, "<td style='color:red;'>  <b> " & drVital.Item("SBP") & "-" & drVital.Item("DBP") & " mm Hg </b></td>", "")
                        Else
                            tempString += If(Val(drVital.Item("SBP")) <> 0, "<td>  <b> " & drVital.Item("SBP") & "-" & drVital.Item("DBP") & " mm Hg </b></td>", "")
                        End If
                    Else
                        ' Without usable limits on either component, BP prints in normal colour.
                        ' It is still only shown when SBP is non-zero.
                        tempString += If(Val(drVital.Item("SBP")) <> 0, "<td>  <b> " & drVital.Item("SBP") & "-" & drVital.Item("DBP") & " mm Hg </b></td>", "")
                    End If


                    If Not IsDBNull(drVital.Item("WEIGHT")) AndAlso Val(drVital.Item("WEIGHT")) > 0 AndAlso Val(drVital.Item("WEIGHT_PANIC_MIN")) > 0 AndAlso Val(drVital.Item("WEIGHT_PANIC_MAX")) > 0 Then
                        If Val(drVital.Item("WEIGHT")) < Val(drVital.Item("WEIGHT_PANIC_MIN")) Or Val(drVital.Item("WEIGHT")) > Val(drVital.Item("WEIGHT_PANIC_MAX")) Then
                            tempString += If(Val(drVital.Item("WEIGHT")) <> 0, "<td style='color:red;'>  <b> " & drVital.Item("WEIGHT") & " kg </b></td>", "")
                        Else
                            tempString += If(Val(drVital.Item("WEIGHT")) <> 0, "<td>  <b> " & drVital.Item("WEIGHT") & " kg </b></td>", "")
                        End If
                    Else
                        tempString += If(Val(drVital.Item("WEIGHT")) <> 0, "<td>  <b> " & drVital.Item("WEIGHT") & " kg </b></td>", "")
                    End If


                    If Not IsDBNull(drVital.Item("HEIGHT")) AndAlso Val(drVital.Item("HEIGHT")) > 0 AndAlso Val(drVital.Item("HEIGHT_PANIC_MIN")) > 0 AndAlso Val(drVital.Item("HEIGHT_PANIC_MAX")) > 0 Then
                        If Val(drVital.Item("HEIGHT")) < Val(drVital.Item("HEIGHT_PANIC_MIN")) Or Val(drVital.Item("HEIGHT")) > Val(drVital.Item("HEIGHT_PANIC_MAX")) Then
                            tempString += If(Val(drVital.Item("HEIGHT")) <> 0, "<td style='color:red;'>  <b> " & drVital.Item("HEIGHT") & " cm </b></td>", "")
                        Else
                            tempString += If(Val(drVital.Item("HEIGHT")) <> 0, "<td>  <b> " & drVital.Item("HEIGHT") & " cm </b></td>", "")
                        End If
                    Else
                        tempString += If(Val(drVital.Item("HEIGHT")) <> 0, "<td>  <b> " & drVital.Item("HEIGHT") & " cm </b></td>", "")
                    End If

                    ' BMI and BSA have no panic check here. They are printed in normal colour
                    ' whenever they are non-zero.
                    tempString += If(Val(drVital.Item("BMI")) <> 0, "<td>  <b> " & drVital.Item("BMI") & " kg/m<sup>2</sup> </b></td>", "")
                    tempString += If(Val(drVital.Item("BSA")) <> 0, "<td>  <b> " & drVital.Item("BSA") & "m<sup>2</sup> </b></td>", "")


                    If Not IsDBNull(drVital.Item("HR")) AndAlso Val(drVital.Item("HR")) > 0 AndAlso Val(drVital.Item("HR_PANIC_MIN")) > 0 AndAlso Val(drVital.Item("HR_PANIC_MAX")) > 0 Then
                        If Val(drVital.Item("HR")) < Val(drVital.Item("HR_PANIC_MIN")) Or Val(drVital.Item("HR")) > Val(drVital.Item("HR_PANIC_MAX")) Then
                            tempString += If(Val(drVital.Item("HR")) <> 0, "<td style='color:red;'>  <b> " & drVital.Item("HR") & "/min </b></td>", "")
                        Else
                            tempString += If(Val(drVital.Item("HR")) <> 0, "<td>  <b> " & drVital.Item("HR") & "/min </b></td>", "")
                        End If
                    Else
                        tempString += If(Val(drVital.Item("HR")) <> 0, "<td>  <b> " & drVital.Item("HR") & "/min </b></td>", "")
                    End If


                    If Not IsDBNull(drVital.Item("HEADC")) AndAlso Val(drVital.Item("HEADC")) > 0 AndAlso Val(drVital.Item("HEADC_PANIC_MIN")) > 0 AndAlso Val(drVital.Item("HEADC_PANIC_MAX")) > 0 Then
                        If Val(drVital.Item("HEADC")) < Val(drVital.Item("HEADC_PANIC_MIN")) Or Val(drVital.Item("HEADC")) > Val(drVital.Item("HEADC_PANIC_MAX")) Then
                            tempString += If(Val(drVital.Item("HEADC")) <> 0, "<td style='color:red;'>  <b> " & drVital.Item("HEADC") & " cm </b></td>", "")
                        Else
                            tempString += If(Val(drVital.Item("HEADC")) <> 0, "<td>  <b> " & drVital.Item("HEADC") & " cm </b></td>", "")
                        End If
                    Else
                        tempString += If(Val(drVital.Item("HEADC")) <> 0, "<td>  <b> " & drVital.Item("HEADC") & " cm </b></td>", "")
                    End If


                    If Not IsDBNull(drVital.Item("BIRTHWEIGHT")) AndAlso Val(drVital.Item("BIRTHWEIGHT")) > 0 AndAlso Val(drVital.Item("BIRTHWEIGHT_PANIC_MIN")) > 0 AndAlso Val(drVital.Item("BIRTHWEIGHT_PANIC_MAX")) > 0 Then
                        If Val(drVital.Item("BIRTHWEIGHT")) < Val(drVital.Item("BIRTHWEIGHT_PANIC_MIN")) Or Val(drVital.Item("BIRTHWEIGHT")) > Val(drVital.Item("BIRTHWEIGHT_PANIC_MAX")) Then
                            tempString += If(Val(drVital.Item("BIRTHWEIGHT")) <> 0, "<td style='color:red;'>  <b> " & drVital.Item("BIRTHWEIGHT") & " kg </b></td>", "")
                        Else
                            tempString += If(Val(drVital.Item("BIRTHWEIGHT")) <> 0, "<td>  <b> " & drVital.Item("BIRTHWEIGHT") & " kg </b></td>", "")
                        End If
                    Else
                        tempString += If(Val(drVital.Item("BIRTHWEIGHT")) <> 0, "<td>  <b> " & drVital.Item("BIRTHWEIGHT") & " kg </b></td>", "")
                    End If


                    If Not IsDBNull(drVital.Item("WAISTC")) AndAlso Val(drVital.Item("WAISTC")) > 0 AndAlso Val(drVital.Item("WAISTC_PANIC_MIN")) > 0 AndAlso Val(drVital.Item("WAISTC_PANIC_MAX")) > 0 Then
                        If Val(drVital.Item("WAISTC")) < Val(drVital.Item("WAISTC_PANIC_MIN")) Or Val(drVital.Item("WAISTC")) > Val(drVital.Item("WAISTC_PANIC_MAX")) Then
                            tempString += If(Val(drVital.Item("WAISTC")) <> 0, "<td style='color:red;'>  <b> " & drVital.Item("WAISTC") & " cm </b></td>", "")
                        Else
                            tempString += If(Val(drVital.Item("WAISTC")) <> 0, "<td>  <b> " & drVital.Item("WAISTC") & " cm </b></td>", "")
                        End If
                    Else
                        tempString += If(Val(drVital.Item("WAISTC")) <> 0, "<td>  <b> " & drVital.Item("WAISTC") & " cm </b></td>", "")
                    End If


                    If Not IsDBNull(drVital.Item("HIPC")) AndAlso Val(drVital.Item("HIPC")) > 0 AndAlso Val(drVital.Item("HIPC_PANIC_MIN")) > 0 AndAlso Val(drVital.Item("HIPC_PANIC_MAX")) > 0 Then
                        If Val(drVital.Item("HIPC")) < Val(drVital.Item("HIPC_PANIC_MIN")) Or Val(drVital.Item("HIPC")) > Val(drVital.Item("HIPC_PANIC_MAX")) Then
                            tempString += If(Val(drVital.Item("HIPC")) <> 0, "<td style='color:red;'>  <b> " & drVital.Item("HIPC") & " cm </b></td>", "")
                        Else
                            tempString += If(Val(drVital.Item("HIPC")) <> 0, "<td>  <b> " & drVital.Item("HIPC") & " cm </b></td>", "")
                        End If
                    Else
                        tempString += If(Val(drVital.Item("HIPC")) <> 0, "<td>  <b> " & drVital.Item("HIPC") & " cm </b></td>", "")
                    End If

                    ' Mid-arm circumference reads its limits from the MIDARM_PANIC columns, not
                    ' from columns named after MIDARMC.
                    If Not IsDBNull(drVital.Item("MIDARMC")) AndAlso Val(drVital.Item("MIDARMC")) > 0 AndAlso Val(drVital.Item("MIDARM_PANIC_MIN")) > 0 AndAlso Val(drVital.Item("MIDARM_PANIC_MAX")) > 0 Then
                        If Val(drVital.Item("MIDARMC")) < Val(drVital.Item("MIDARM_PANIC_MIN")) Or Val(drVital.Item("MIDARMC")) > Val(drVital.Item("MIDARM_PANIC_MAX")) Then
                            tempString += If(Val(drVital.Item("MIDARMC")) <> 0, "<td style='color:red;'>  <b> " & drVital.Item("MIDARMC") & " cm </b></td>", "")
                        Else
                            tempString += If(Val(drVital.Item("MIDARMC")) <> 0, "<td>  <b> " & drVital.Item("MIDARMC") & " cm </b></td>", "")
                        End If
                    Else
                        tempString += If(Val(drVital.Item("MIDARMC")) <> 0, "<td>  <b> " & drVital.Item("MIDARMC") & " cm </b></td>", "")
                    End If


                    If Not IsDBNull(drVital.Item("HEADNECKC")) AndAlso Val(drVital.Item("HEADNECKC")) > 0 AndAlso Val(drVital.Item("HEADNECKC_PANIC_MIN")) > 0 AndAlso Val(drVital.Item("HEADNECKC_PANIC_MAX")) > 0 Then
                        If Val(drVital.Item("HEADNECKC")) < Val(drVital.Item("HEADNECKC_PANIC_MIN")) Or Val(drVital.Item("HEADNECKC")) > Val(drVital.Item("HEADNECKC_PANIC_MAX")) Then
                            tempString += If(Val(drVital.Item("HEADNECKC")) <> 0, "<td style='color:red;'>  <b> " & drVital.Item("HEADNECKC") & " cm </b></td>", "")
                        Else
                            tempString += If(Val(drVital.Item("HEADNECKC")) <> 0, "<td>  <b> " & drVital.Item("HEADNECKC") & " cm </b></td>", "")
                        End If
                    Else
                        tempString += If(Val(drVital.Item("HEADNECKC")) <> 0, "<td>  <b> " & drVital.Item("HEADNECKC") & " cm </b></td>", "")
                    End If

                    If Not IsDBNull(drVital.Item("SPO2")) AndAlso Val(drVital.Item("SPO2")) > 0 AndAlso Val(drVital.Item("SPO2_PANIC_MIN")) > 0 AndAlso Val(drVital.Item("SPO2_PANIC_MAX")) > 0 Then
                        If Val(drVital.Item("SPO2")) < Val(drVital.Item("SPO2_PANIC_MIN")) Or Val(drVital.Item("SPO2")) > Val(drVital.Item("SPO2_PANIC_MAX")) Then
                            tempString += If(Val(drVital.Item("SPO2")) <> 0, "<td style='color:red;'>  <b> " & drVital.Item("SPO2") & " % </b></td>", "")
                        Else
                            tempString += If(Val(drVital.Item("SPO2")) <> 0, "<td>  <b> " & drVital.Item("SPO2") & " % </b></td>", "")
                        End If
                    Else
                        tempString += If(Val(drVital.Item("SPO2")) <> 0, "<td>  <b> " & drVital.Item("SPO2") & " % </b></td>", "")
                    End If

                    If Not IsDBNull(drVital.Item("CRT")) AndAlso Val(drVital.Item("CRT")) > 0 AndAlso Val(drVital.Item("CRT_PANIC_MIN")) > 0 AndAlso Val(drVital.Item("CRT_PANIC_MAX")) > 0 Then
                        If Val(drVital.Item("CRT")) < Val(drVital.Item("CRT_PANIC_MIN")) Or Val(drVital.Item("CRT")) > Val(drVital.Item("CRT_PANIC_MAX")) Then
                            tempString += If(Val(drVital.Item("CRT")) <> 0, "<td style='color:red;'>  <b>" & drVital.Item("CRT") & " sec </b></td>", "")
                        Else
                            tempString += If(Val(drVital.Item("CRT")) <> 0, "<td>  <b>" & drVital.Item("CRT") & " sec </b></td>", "")
                        End If
                    Else
                        tempString += If(Val(drVital.Item("CRT")) <> 0, "<td>  <b>" & drVital.Item("CRT") & " sec </b></td>", "")
                    End If

                    ' The blood glucose value is checked against the BLOODGLUCOSE panic columns
                    ' and shown with the mg/dl suffix.
                    If Not IsDBNull(drVital.Item("BGLEVEL")) AndAlso Val(drVital.Item("BGLEVEL")) > 0 AndAlso Val(drVital.Item("BLOODGLUCOSE_PANIC_MIN")) > 0 AndAlso Val(drVital.Item("BLOODGLUCOSE_PANIC_MAX")) > 0 Then
                        If Val(drVital.Item("BGLEVEL")) < Val(drVital.Item("BLOODGLUCOSE_PANIC_MIN")) Or Val(drVital.Item("BGLEVEL")) > Val(drVital.Item("BLOODGLUCOSE_PANIC_MAX")) Then
                            tempString += If(Val(drVital.Item("BGLEVEL")) <> 0, "<td style='color:red;'>  <b>" & drVital.Item("BGLEVEL") & " mg/dl </b></td>", "")
                        Else
                            tempString += If(Val(drVital.Item("BGLEVEL")) <> 0, "<td>  <b>" & drVital.Item("BGLEVEL") & " mg/dl </b></td>", "")
                        End If
                    Else
                        tempString += If(Val(drVital.Item("BGLEVEL")) <> 0, "<td>  <b>" & drVital.Item("BGLEVEL") & " mg/dl </b></td>", "")
                    End If

                    If Not IsDBNull(drVital.Item("PAINSCORE")) AndAlso Val(drVital.Item("PAINSCORE")) > 0 AndAlso Val(drVital.Item("PAINSCORE_PANIC_MIN")) > 0 AndAlso Val(drVital.Item("PAINSCORE_PANIC_MAX")) > 0 Then
                        If Val(drVital.Item("PAINSCORE")) < Val(drVital.Item("PAINSCORE_PANIC_MIN")) Or Val(drVital.Item("PAINSCORE")) > Val(drVital.Item("PAINSCORE_PANIC_MAX")) Then
                            ' Pain score is formatted with the "0" pattern, so a stored 6.0 prints
                            ' as "6".
                            tempString += If(Val(drVital.Item("PAINSCORE")) <> 0, "<td style='color:red;'>  <b>" & Format(drVital.Item("PAINSCORE"), "0") & " </b></td>", "")
                        Else
                            tempString += If(Val(drVital.Item("PAINSCORE")) <> 0, "<td>  <b>" & Format(drVital.Item("PAINSCORE"), "0") & " </b></td>", "")
                        End If
                    Else
                        tempString += If(Val(drVital.Item("PAINSCORE")) <> 0, "<td>  <b>" & Format(drVital.Item("PAINSCORE"), "0") & " </b></td>", "")
                    End If

                    ' EWS takes its limits from the VNN_EWSPANIC columns and is printed as a whole
                    ' number, like the pain score.
                    If Not IsDBNull(drVital.Item("EWS")) AndAlso Val(drVital.Item("EWS")) > 0 AndAlso Val(drVital.Item("VNN_EWSPANIC_MIN")) > 0 AndAlso Val(drVital.Item("VNN_EWSPANIC_MAX")) > 0 Then
                        If Val(drVital.Item("EWS")) < Val(drVital.Item("VNN_EWSPANIC_MIN")) Or Val(drVital.Item("EWS")) > Val(drVital.Item("VNN_EWSPANIC_MAX")) Then
                            tempString += If(Val(drVital.Item("EWS")) <> 0, "<td style='color:red;'>  <b>" & Format(drVital.Item("EWS"), "0") & " </b></td>", "")
                        Else
                            tempString += If(Val(drVital.Item("EWS")) <> 0, "<td>  <b>" & Format(drVital.Item("EWS"), "0") & " </b></td>", "")
                        End If
                    Else
                        tempString += If(Val(drVital.Item("EWS")) <> 0, "<td>  <b>" & Format(drVital.Item("EWS"), "0") & " </b></td>", "")
                    End If

                    ' Closing tags are only added on the path where a reading was found, so
                    ' opening and closing tags stay paired.
                    tempString += "</tr> "
                    tempString += "</table>"
                    tempString += "</div>"
                End If
                If tempString <> "" Then
                    _sdata = _sdata.Replace("[Vital Signs]", tempString)
                Else
                    _sdata = _sdata.Replace("[Vital Signs]", "")
                End If
            End If

            'Allergies
            tempString = ""
            ' Allergies are built from up to three sources: two structured lists and the
            ' consultation's free-text allergy.
            If _sdata.IndexOf("[Allergies]") >= 0 Then
                Dim objAlgy As New AllergiesBLL
                Dim otherAlgyDt As New DataTable
                ' The two lookups differ only in their type argument. The first result is rendered
                ' under "Drug Allergies" and the second under "Other Allergies".
                dt = objAlgy.RetrieveAsDt(_PtNo, 50, "D")
                otherAlgyDt = objAlgy.RetrieveAsDt(_PtNo, 50, "X")
                ' Each list gets its own table, opened and closed only when that list has rows, so
                ' an empty list adds no markup.
                If dt.Rows.Count > 0 Then
                    tempString += " <table class='TableData' style='width:100%;'>"
                End If
                ' Numbering restarts at 1 for each list, so drug and other allergies are numbered
                ' separately.
                Dim count As Integer = 1
                If dt.Rows.Count > 0 Then
                    tempString += "    <tr>"
                    tempString += "   <td  class='PrintSubTitle'>Drug Allergies</td>"
                    tempString += "   </tr>"
                End If
                For Each drow In dt.Rows

                    tempString += "    <tr>"
                    ' Each drug allergy shows the generic name, followed by the medicine item in
                    ' parentheses when that item is not null. The whole text is proper-cased,
                    ' HTML-encoded and coloured red.
                    tempString += "   <td style='white-space:normal;color: rgb(255, 68, 68);'>" & count & ". " & HttpUtility.HtmlEncode(StrConv(drow("GenericName") & IIf(IsDBNull(drow("MedicineItem")) = True, "", " (" & drow("MedicineItem") & ") "), VbStrConv.ProperCase)) & "</td>"
                    tempString += "   </tr>"
                    count = count + 1
                Next
                If dt.Rows.Count > 0 Then
                    tempString += " </table>"
                End If

                If otherAlgyDt.Rows.Count > 0 Then
                    tempString += " <table class='TableData' style='width:100%;'>"
                End If

                Dim othcount As Integer = 1
                If otherAlgyDt.Rows.Count > 0 Then
                    tempString += "    <tr>"
                    tempString += "   <td  class='PrintSubTitle'>Other Allergies</td>"
                    tempString += "   </tr>"
                End If

                For Each drow In otherAlgyDt.Rows

                    tempString += "    <tr>"
                    ' Other allergies show the allergy type with the allergy text in parentheses.
                    ' No null check is made on these two columns.
                    tempString += "   <td style='white-space:normal;color: rgb(255, 68, 68);'>" & othcount & ". " & HttpUtility.HtmlEncode(StrConv(drow("ALGYTYPE") & " (" & drow("OtherAllergy") & ") ", VbStrConv.ProperCase)) & "</td>"
                    tempString += "   </tr>"
                    othcount = othcount + 1
                Next

                If otherAlgyDt.Rows.Count > 0 Then
                    tempString += " </table>"
                End If
                ' The consultation's free-text allergy is added as a separate table that also has
                ' an "Other Allergies" heading. When both this text and structured other allergies
                ' exist, that heading appears twice.
                If objOpConsultDto.OtherAllergy.Length > 0 Then
                    tempString += " <table class='TableData' style='width:100%;'>"
                    tempString += "    <tr>"
                    tempString += "    <td  class='PrintSubTitle'>Other Allergies</td>"
                    tempString += "    </tr>"
                    tempString += "    <tr><td colspan='2' style='white-space:normal;color: rgb(255, 68, 68);'>" & HttpUtility.HtmlEncode(objOpConsultDto.OtherAllergy) & "</td></tr>"
                    tempString += " </table>"
                End If
                ' When none of the three sources produced anything, the token is removed.
                If tempString <> "" Then
                    _sdata = _sdata.Replace("[Allergies]", tempString)
                Else
                    _sdata = _sdata.Replace("[Allergies]", "")
                End If
            End If

            'Complaints
            tempString = ""
            ' The complaints section builds two tables from several LoadCompExam calls on the same
            ' consultation key, each with a different category code.
            If _sdata.IndexOf("[Complaints]") >= 0 Then
                dt = objEmrItemBll.LoadCompExam(VisitKey, "1", "", "", "", "", 0)
                ' The first table is opened before any rows are checked. The buffer is therefore
                ' never empty on this path, and the template always receives at least empty table
                ' markup.
                tempString += " <table class='TableData' style='width:100%;'>"
                If dt.Rows.Count > 0 Then
                    tempString += "    <tr>"
                    tempString += "   <th class='TableHead' style='width:25%;' align='left' >Chief Complaints</th>"
                    tempString += "   <th class='TableHead' style='width:75%;' align='left'>Remarks</th>"
                    tempString += "   </tr>"
                    For Each drow In dt.Rows
                        ' The period is appended in parentheses only when it is numerically
                        ' positive. For example, Period 3 gives "(3 " followed by the text that
                        ' GetPeriodType returns for the PERIODTYPE value, then ")".
                        tempString += "<tr><td>" & HttpUtility.HtmlEncode(drow("DESCRIPTION").ToString) & " " & IIf(Val(drow("Period")) > 0, "(" & HttpUtility.HtmlEncode(drow("Period").ToString) & " " & GetPeriodType(drow("PERIODTYPE")) & ")", "") & "</td>"
                        tempString += "<td style='white-space:normal;'>" & HttpUtility.HtmlEncode(drow("REMARKS").ToString) & "</td></tr>"
                    Next
                Else
                    ' The free-text complaints on the consultation are used only when there are no
                    ' structured complaint rows.
                    If objOpConsultDto.Complaints.Length > 0 Then
                        tempString += "   <tr>"
                        tempString += "   <td colspan='2' class='PrintSubTitle'>Complaints</td>"
                        tempString += "   </tr>"
                        tempString += "<tr><td colspan='2' align='left' style='white-space:normal;' >" & HttpUtility.HtmlEncode(objOpConsultDto.Complaints) & "</td></tr>"
                    End If
                End If
                ' Rows from this category each add a subheading row with their description,
                ' followed by a full-width remarks row. The category has no free-text fallback.
                dt = objEmrItemBll.LoadCompExam(VisitKey, "10", "", "", "", "", 0)
                If dt.Rows.Count > 0 Then
                    For Each drow In dt.Rows
                        tempString += "<tr><td  class='PrintSubTitle'>" & HttpUtility.HtmlEncode(drow("DESCRIPTION").ToString) & "</td><td>&nbsp;</td></tr>"
                        tempString += "<tr><td colspan='2' align='left' style='white-space:normal;' >" & HttpUtility.HtmlEncode(drow("REMARKS").ToString) & "</td></tr>"
                    Next
                End If
                ' Structured history rows take precedence. The consultation's HistoryOfComplaints
                ' text is used only when there are none.
                dt = objEmrItemBll.LoadCompExam(VisitKey, "2", "", "", "", "", 0)
                If dt.Rows.Count > 0 Then
                    tempString += "<tr><td  class='PrintSubTitle'>History of Complaints</td><td>&nbsp;</td></tr>"
                    For Each drow In dt.Rows
                        tempString += "<tr><td  align='left'>" & HttpUtility.HtmlEncode(drow("DESCRIPTION").ToString) & "</td>"
                        tempString += "<td align='left' style='white-space:normal;' >" & HttpUtility.HtmlEncode(drow("REMARKS").ToString) & "</td></tr>"
                    Next
                Else
                    If objOpConsultDto.HistoryOfComplaints.Length > 0 Then
                        tempString += "<tr><td  class='PrintSubTitle'>History of Complaints</td><td>&nbsp;</td></tr>"
                        tempString += "<tr><td colspan='2' align='left' style='white-space:normal;' >" & HttpUtility.HtmlEncode(objOpConsultDto.HistoryOfComplaints) & "</td></tr>"
                    End If
                End If
                tempString += " </table>"
                ' headvalue is set to True unconditionally before the second table is opened, so
                ' the closing tag is always written.
                Dim headvalue As Boolean = False

                ' The second table holds the review-of-systems or general examination content,
                ' followed by physical or local examination.
                dt = objEmrItemBll.LoadCompExam(VisitKey, "5", "", "", "", "", 0)
                headvalue = True
                tempString += " <table class='TableData' style='width:100%;'>"
                If dt.Rows.Count > 0 Then
                    tempString += "<tr><td  class='PrintSubTitle'>Review of systems</td><td>&nbsp;</td></tr>"
                    For Each drow In dt.Rows
                        tempString += "<tr><td align='left' style='white-space:normal;'>" & HttpUtility.HtmlEncode(drow("DESCRIPTION").ToString) & "</td>"
                        tempString += "<td align='left' style='white-space:normal;'>" & HttpUtility.HtmlEncode(drow("REMARKS").ToString) & "</td></tr>"
                    Next
                Else
                    ' General examination free text is the fallback when there are no
                    ' review-of-systems rows.
                    If objOpConsultDto.GeneralExam.Length > 0 Then
                        tempString += "<tr><td  class='PrintSubTitle'>General Examination</td><td>&nbsp;</td></tr>"
                        tempString += "<tr><td style='white-space:normal;'>" & HttpUtility.HtmlEncode(objOpConsultDto.GeneralExam) & "</td></tr>"
                    End If
                End If
                ' Structured physical examination rows take precedence over the consultation's
                ' local examination text.
                dt = objEmrItemBll.LoadCompExam(VisitKey, "6", "", "", "", "", 0)
                If dt.Rows.Count > 0 Then
                    tempString += "<tr ><td  class='PrintSubTitle'>Physical Examination</td><td>&nbsp;</td></tr>"

                    For Each drow In dt.Rows
                        tempString += "<tr><td align='left' style='white-space:normal;'>" & HttpUtility.HtmlEncode(drow("DESCRIPTION").ToString) & "</td>"
                        tempString += "<td align='left' style='white-space:normal;'>" & HttpUtility.HtmlEncode(drow("REMARKS").ToString) & "</td></tr>"

                    Next
                Else
                    If objOpConsultDto.LocalExam.Length > 0 Then
                        tempString += "<tr><td class='PrintSubTitle'>Local Examination</td></tr>"
                        tempString += "<tr><td colspan='2' style='white-space:normal;'>" & HttpUtility.HtmlEncode(objOpConsultDto.LocalExam) & "</td></tr>"
                    End If
                End If


                If headvalue = True Then
                    tempString += "</table>"

                End If


                ' The else branch is not reached on this path, because the buffer always holds at
                ' least the table tags opened above.
                If tempString <> "" Then
                    _sdata = _sdata.Replace("[Complaints]", tempString)
                Else
                    _sdata = _sdata.Replace("[Complaints]", "")
                End If
            End If
            ' Placeholders not handled above, and tokens whose data was missing, are left as they
            ' are in the returned template.
            Return _sdata
        Catch ex As Exception
            ' On any exception the message is written to a text file through AppSettings, prefixed
            ' with the method name.
            Dim _AppSettings As New AppSettings
            _AppSettings.SaveTextToFile("getCovertedData:" + ex.Message)
            ' The partially converted template is returned. Replacements made before the failure
            ' are kept, and every placeholder after it is left unchanged.
            Return _sdata
        End Try
    End Function
End Class
