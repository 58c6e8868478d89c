' Fills an inpatient report template by replacing bracketed placeholders such as [PatientName] or
' [Vital Signs] with text and HTML built from patient, insurance, appointment, hospital, doctor
' and clinical records. The single method first parses the admit date and loads the hospital
' settings and the inpatient consultation. The consultation's key and visit fields then drive
' every clinical section. Patient fields come from the first row of the passed table, which is
' later reused to hold hospital details, so patient lookups must stay ahead of that reassignment.
' Each clinical section is queried and rendered only when its placeholder occurs in the template.
' Exceptions after the setup are logged, and the partly filled template is returned.
Imports System.Data.OracleClient
Imports System.Globalization
Imports System.Text
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.Security
Imports SautinSoft

Partial Public Class EMRIPDynamicPageGenerationBLL

#Region "Read Converted Data Of All  IP Functioanlity"
    ''' <summary>
    ''' Returns _sdata with its placeholders replaced. _dtPatDetails must supply, in its first row,
    ''' the patient columns read below. When both _FromDate and _ToDate are given, they bound the
    ''' anaesthetic machine vitals window and must be in dd/MM/yyyy hh:mm tt form.
    ''' </summary>
    Public Function getCovertedDataIP(ByVal _sdata As String, ByVal _dtPatDetails As DataTable, ByVal _Cmodule As String, ByVal _AdmitDate As String, ByVal _Ipno As String, ByVal _DoCode As String, ByVal _Ptno As String, ByVal _VisitNo As String, ByVal _FromDate As String, ByVal _ToDate As String) As String
        Dim objGenfunc As New SqlDataLayer.ClassDbFunctions
        Dim _FrmDate As Date
        Dim objGen As New SqlDataLayer.ClassDbFunctions
        Dim objEMRItemBLL As New EMRItemBLL
        Dim _dtSettings As New DataTable

        Dim _sbrounds As New StringBuilder
        Dim _VisitData As IPConsultDto = New IPConsultDto
        Dim _IPConsultBLL As IPConsultBLL = New IPConsultBLL
        Dim _MasSetDto As HospitalSettingsDto = New HospitalSettingsDto
        Dim _SettingsBll As SettingsBLL = New SettingsBLL
        Dim _HospBll As HospitalBLL = New HospitalBLL
        Dim age As String
        Dim _objDoctor As New DoctorBLL
        Dim _DoctorDto As DoctorDto = New DoctorDto
        Dim _criteria As New Criteria
        Dim _objpBLL As New IpPatientRoundsBLL
        Dim _DoctorBLL As New DoctorBLL
        Dim _dtMasDoctor As New DataTable

        Dim _dtAge As DateTime

        ' The admit date is parsed before the Try block. For the NS module an unparsable date
        ' throws straight to the caller without being logged. Other modules ignore the parse
        ' result.
        If _Cmodule = "NS" Then
            If objGenfunc.ConvertToDate(_AdmitDate, _dtAge, "dd/MM/yyyy") = False Then
                Throw New Exception("Invalid Admit Date")
            End If
        Else
            objGen.ConvertToDate(_AdmitDate, _dtAge, "dd/MM/yyyy")


        End If

        Dim _i As Integer
        Dim _opKey As Long
        Dim _Index As Integer = -1
        Dim _currPtno As String
        Dim ds As DataTable

        Dim DtDiagnosis As DataTable
        Dim DtAllergies As DataTable
        Dim DtVitals As DataTable
        Dim DtNurseNotes As DataTable
        Dim DtCarePlan As DataTable
        Dim DtMedicationGroup As DataTable

        Try


            ' Hospital settings are read once here. Their temperature unit is used by both vitals
            ' tables, for the headings and for the Celsius or Fahrenheit column choice.
            _MasSetDto = _SettingsBll.GetHospitalSettings()

            'Patient age
            _currPtno = _Ptno

            ' Despite its name, _dtAge holds the parsed admit date, and it is passed to the
            ' consultation lookup. The returned visit supplies the key, visit serial number, visit
            ' date, patient number and free-text fields that the later sections use.
            _VisitData = _IPConsultBLL.GetIPConsultation(_Ipno, _currPtno, _DoCode, _dtAge, "", "", DateTime.MinValue)


            ' A zero key means no consultation was found. Diagnosis then becomes empty, and
            ' Prescription, Progress Notes and Care Plan skip their queries.
            _opKey = _VisitData.OpnKey
            ' With no patient row, none of the patient, insurance or appointment placeholders is
            ' touched, and they stay in the output as written.
            If _dtPatDetails.Rows.Count > 0 Then
                ' The age text joins only the non-zero parts with commas. For example 2 years, 0
                ' months and 5 days give "2 Years, 5 Days", and 0 years, 0 months and 12 days give
                ' "12 Days".
                If (_dtPatDetails.Rows(0)("PTN_YEARAGE") > 0) Then
                    age = _dtPatDetails.Rows(0)("PTN_YEARAGE") & " Years"
                End If
                If (_dtPatDetails.Rows(0)("PTN_MONTHAGE") > 0) Then
                    If (age <> "") Then
                        age += ", "
                    End If
                    age = age & _dtPatDetails.Rows(0)("PTN_MONTHAGE") & " Months"
                End If
                If (_dtPatDetails.Rows(0)("PTN_DAYAGE") > 0) Then
                    If (age <> "") Then
                        age += ", "
                    End If
                    age = age & _dtPatDetails.Rows(0)("PTN_DAYAGE") & " Days"
                End If

                ' String.Replace fills every occurrence of a placeholder, so the same tag may
                ' appear several times in the template and each copy gets the value.
                _sdata = _sdata.Replace("[Patient#]", _dtPatDetails.Rows(0)("PT_NO"))
                ' The title's periods are removed and one ". " is added before the name. The whole
                ' string is then proper-cased and HTML-encoded, so "MR." and "JOHN SMITH" become
                ' "Mr. John Smith".
                _sdata = _sdata.Replace("[PatientName]", HttpUtility.HtmlEncode(StrConv(CStr(_dtPatDetails.Rows(0)("PTC_TITLE").ToString.Replace(".", "") & ". " & _dtPatDetails.Rows(0)("PTC_PTNAME")), VbStrConv.ProperCase)))
                _sdata = _sdata.Replace("[Age#]", age)
                _sdata = _sdata.Replace("[Gender]", GetGender(CStr(_dtPatDetails.Rows(0)("PTC_SEX"))))
                ' A null birth date leaves [Date Of Birth] in place. Admission date and ward below
                ' behave the same way when their column is null.
                If (Not IsDBNull(_dtPatDetails.Rows(0)("PTD_DOB"))) Then
                    _sdata = _sdata.Replace("[Date Of Birth]", objGen.GetDateString(_dtPatDetails.Rows(0)("PTD_DOB"), "dd/MM/yyyy"))
                End If

                If (Not IsDBNull(_dtPatDetails.Rows(0)("ADMITDATE"))) Then

                    _sdata = _sdata.Replace("[Admission Date]", objGen.GetDateString(_dtPatDetails.Rows(0)("ADMITDATE"), "dd/MM/yyyy"))
                End If
                If (Not IsDBNull(_dtPatDetails.Rows(0)("NurStation"))) Then

                    _sdata = _sdata.Replace("[Ward]", HttpUtility.HtmlEncode(_dtPatDetails.Rows(0)("NurStation").ToString))
                End If
                ' These free-text fields are HTML-encoded because they land inside markup. A null
                ' column becomes an empty string through ToString.
                _sdata = _sdata.Replace("[Marital Status]", HttpUtility.HtmlEncode(_dtPatDetails.Rows(0)("MarritalStatus").ToString))

                _sdata = _sdata.Replace("[Occupation]", HttpUtility.HtmlEncode(_dtPatDetails.Rows(0)("Occupation").ToString))

                _sdata = _sdata.Replace("[Religion]", HttpUtility.HtmlEncode(_dtPatDetails.Rows(0)("Religion").ToString))

                _sdata = _sdata.Replace("[Mobile]", HttpUtility.HtmlEncode(_dtPatDetails.Rows(0)("PTC_MOBILE").ToString))
                _sdata = _sdata.Replace("[Email]", HttpUtility.HtmlEncode(_dtPatDetails.Rows(0)("PTC_EMAIL").ToString))

                ' Each address line is encoded on its own before the <br/> tags are added, so only
                ' the breaks reach the page as markup. Empty lines still leave their break.
                _sdata = _sdata.Replace("[Address]", HttpUtility.HtmlEncode(_dtPatDetails.Rows(0)("PTC_LOADD1").ToString) & "<br/>" & HttpUtility.HtmlEncode(_dtPatDetails.Rows(0)("PTC_LOADD2").ToString) & "<br/>" & HttpUtility.HtmlEncode(_dtPatDetails.Rows(0)("PTC_LOADD3").ToString))
                _sdata = _sdata.Replace("[Nationality]", HttpUtility.HtmlEncode(_dtPatDetails.Rows(0)("PTC_Nationality").ToString))

                '----- Patient Insurance---

                Dim dtInsDetails As New DataTable
                Dim _insuranceBll As New InsuranceBLL

                ' Insurance placeholders are filled only when the patient row has a non-null,
                ' non-empty insurance serial and the lookup returns a row. Otherwise they stay in
                ' the text.
                If (Not IsDBNull(_dtPatDetails.Rows(0)("INS_SLNO"))) Then
                    If _dtPatDetails.Rows(0)("INS_SLNO") <> "" Then

                        dtInsDetails = _insuranceBll.LoadInsuranceDetails(_dtPatDetails.Rows(0)("PT_NO").ToString, _dtPatDetails.Rows(0)("INS_SLNO").ToString)
                        If dtInsDetails.Rows.Count > 0 Then
                            ' The TPA name is used when present. Otherwise the insurance company
                            ' name is used.
                            _sdata = _sdata.Replace("[Insurance]", IIf(Not IsDBNull(dtInsDetails.Rows(0)("TPANAME")), dtInsDetails.Rows(0)("TPANAME"), dtInsDetails.Rows(0)("INSCOMPANY")))
                            _sdata = _sdata.Replace("[Card NO.]", HttpUtility.HtmlEncode(Convert.ToString(IIf(Not IsDBNull(dtInsDetails.Rows(0)("INC_MEMBERID")), dtInsDetails.Rows(0)("INC_MEMBERID"), ""))))

                            _sdata = _sdata.Replace("[Policy NO.]", HttpUtility.HtmlEncode(Convert.ToString(IIf(Not IsDBNull(dtInsDetails.Rows(0)("INS_POLICYNO")), dtInsDetails.Rows(0)("INS_POLICYNO"), ""))))

                            ' The deduction falls back from the amount column to the percentage
                            ' column, and finally to "0" when both are null.
                            _sdata = _sdata.Replace("[Deduction]", IIf(Not IsDBNull(dtInsDetails.Rows(0)("OP_DEDUCTAMT")), dtInsDetails.Rows(0)("OP_DEDUCTAMT"), IIf(Not IsDBNull(dtInsDetails.Rows(0)("OPN_DEDUCTPER")), dtInsDetails.Rows(0)("OPN_DEDUCTPER"), "0")))


                            ' The expiry date is inserted in the column's default string form, not
                            ' through the dd/MM/yyyy formatting used for other dates.
                            _sdata = _sdata.Replace("[Insurance Expiry Date]", IIf(Not IsDBNull(dtInsDetails.Rows(0)("IND_PTO")), dtInsDetails.Rows(0)("IND_PTO"), ""))
                        End If
                    End If
                End If


                '---End   Patient Insurance---

                If _VisitNo <> "" Then


                    Dim _appnBll As New AppointmentBLL
                    Dim _appointmentKey As Long
                    ds = New DataTable

                    If _dtPatDetails.Rows(0)("BK_SLNO").ToString <> "" Then
                        _appointmentKey = _dtPatDetails.Rows(0)("BK_SLNO").ToString

                        ' The appointment lookup reads HoCode from the current web session, so
                        ' this path needs an HTTP request context with that session value set.
                        ds = _appnBll.GetAppointmentInfo(CType("" & _appointmentKey & "", Long), "" & HttpContext.Current.Session("HoCode").ToString & "", "", "S")
                        If ds.Rows.Count > 0 Then
                            _sdata = _sdata.Replace("[Appointment Time]", IIf(Not ds.Rows(0)("AppnTime").ToString = "", ds.Rows(0)("AppnTime").ToString, ""))
                        Else
                            _sdata = _sdata.Replace("[Appointment Time]", "")
                        End If
                    Else
                        _sdata = _sdata.Replace("[Appointment Time]", "")
                    End If
                Else
                    _sdata = _sdata.Replace("[Appointment Time]", "")
                End If
                ' Registration date and passport expiry are inserted in their plain string form,
                ' empty when the column is empty or null.
                _sdata = _sdata.Replace("[Patient Registered Date]", IIf(Not _dtPatDetails.Rows(0)("RegDate").ToString = "", _dtPatDetails.Rows(0)("RegDate").ToString, ""))
                ' In Visual Basic a string compared with Nothing is also equal to an empty string,
                ' so both an empty and a missing visit number give an empty value here.
                _sdata = _sdata.Replace("[Visit NO.]", IIf(Not _VisitNo = Nothing, _VisitNo, ""))

                _sdata = _sdata.Replace("[Company]", HttpUtility.HtmlEncode(_dtPatDetails.Rows(0)("ORGANISATION").ToString))

                ' Emergency Contact is filled from the same mobile column as [Mobile].
                _sdata = _sdata.Replace("[Emergency Contact]", HttpUtility.HtmlEncode(_dtPatDetails.Rows(0)("PTC_MOBILE").ToString))
                _sdata = _sdata.Replace("[Emirates ID]", HttpUtility.HtmlEncode(_dtPatDetails.Rows(0)("PTC_CIVILCARDNO").ToString))
                _sdata = _sdata.Replace("[Passport NO.]", HttpUtility.HtmlEncode(_dtPatDetails.Rows(0)("PassportNo").ToString))

                _sdata = _sdata.Replace("[Issues Place]", HttpUtility.HtmlEncode(_dtPatDetails.Rows(0)("PassportIssuePlace").ToString))

                _sdata = _sdata.Replace("[Passport Expiry Date]", IIf(Not _dtPatDetails.Rows(0)("PassportExpiry").ToString = "", _dtPatDetails.Rows(0)("PassportExpiry").ToString, ""))
            End If


            ' Print date and time come from the server clock at the moment of conversion. The time
            ' is in 12-hour form with AM or PM.
            _sdata = _sdata.Replace("[Print Date]", objGen.GetDateString(System.DateTime.Now, "dd/MM/yyyy"))
            _sdata = _sdata.Replace("[Print Time]", objGen.GetDateString(System.DateTime.Now, "hh:mm:ss tt"))
            ' From here on _dtPatDetails holds the hospital table, so every patient placeholder
            ' must be handled above this line.
            _dtPatDetails = _HospBll.RetrieveAsDt()


            If _dtPatDetails.Rows.Count > 0 Then
                ' Hospital values are inserted as stored, and the four address lines are joined
                ' with <br/> tags.
                _sdata = _sdata.Replace("[Hospital Name]", CStr(_dtPatDetails.Rows(0)("HospitalName").ToString))
                _sdata = _sdata.Replace("[Hospital Address]", CStr(_dtPatDetails.Rows(0)("HospitalAddress1").ToString & "<br/>" & _dtPatDetails.Rows(0)("HospitalAddress2").ToString & "<br/>" & _dtPatDetails.Rows(0)("HospitalAddress3").ToString & "<br/>" & _dtPatDetails.Rows(0)("HospitalAddress4").ToString))
                _sdata = _sdata.Replace("[Hospital Email]", CStr(_dtPatDetails.Rows(0)("HospitalEmail").ToString))

            End If

            'Doctor Details
            _criteria.Clear()
            ' The doctor is looked up by the _DoCode argument. ElementAtOrDefault(0) gives Nothing
            ' when no doctor matches, and each doctor placeholder then becomes empty.
            _criteria.Add("DoCode", "=", _DoCode, "")
            _DoctorDto = _objDoctor.Retrieve(_criteria).ElementAtOrDefault(0)
            _sdata = _sdata.Replace("[DoctorName]", CStr(IIf(Not IsNothing(_DoctorDto), _DoctorDto.DocName, "")))
            _sdata = _sdata.Replace("[Qualification]", CStr(IIf(Not IsNothing(_DoctorDto), _DoctorDto.DocQualification, "")))
            _sdata = _sdata.Replace("[Speciality]", CStr(IIf(Not IsNothing(_DoctorDto), _DoctorDto.Speciality, "")))
            _sdata = _sdata.Replace("[Doctor Registraion No]", CStr(IIf(Not IsNothing(_DoctorDto), _DoctorDto.DocRegNo, "")))

            Dim _RoundDoctor As String = ""
            ' The consultation key gates the Diagnosis section. Without a key the placeholder is
            ' replaced with nothing.
            If _opKey <> 0 Then

                ' Single quotes in the doctor code are doubled so the value stays inside the
                ' quoted filter literal.
                _dtMasDoctor = _DoctorBLL.GetDatatable("A.DO_CODE = '" & Replace(_VisitData.DoctorCode, "'", "''") & "'", "", "", "")
                _RoundDoctor += "<div style='box-shadow: 0px 0px 1px 0px #ababab;padding: 10px;position: relative;'" & "class='LGShadow' width='100%'><span style='display:inline-block;width:12%;'>" & "Rounds Date" & "</span>:<span style='display:inline-block;width:12%;'>" & Format(_VisitData.VisitDate, "dd/MM/yyyy") & "</span>" & "Doctor: Dr. " & _dtMasDoctor.Rows(0)("DocName").ToString
                _RoundDoctor += "</div>"

                ' Diagnosis data is loaded only when the template asks for it. If the load returns
                ' Nothing, the placeholder is left in place.
                If _sdata.IndexOf("[Diagnosis]") >= 0 Then
                    _i = 1
                    Dim _Diagnosis As String = ""
                    Dim _DiagnosisBll As IpDiagnosisBLL
                    _DiagnosisBll = New IpDiagnosisBLL
                    Dim _blnHasSecondly As Boolean = False
                    Dim _drloopDiagnosis As DataRow
                    DtDiagnosis = _DiagnosisBll.LoadDiagnosis(_currPtno, _opKey, Nothing, "", "", "")

                    If Not (DtDiagnosis Is Nothing) Then
                        ' The panel opens when there are coded diagnoses or non-blank
                        ' other-diagnosis text. The close tags below use the same test, so the
                        ' divs balance.
                        If (DtDiagnosis.Rows.Count > 0) Or _VisitData.IPOthrDiagnosis.Trim.Length > 0 Then
                            _Diagnosis += "<div class='TSDashBoard W98 LGBorder LGShadow'>"
                            _Diagnosis += "<h4>" + "Diagnosis " + "</h4>"
                            _Diagnosis += "<div class='DashContent' style='margin-bottom: 0px;' >"
                            Dim _blnHasPrincipal As Boolean = False
                            ' Sorting by ICD_LEVEL puts level 1 rows first, and each flag lets its
                            ' heading print only once. For example, levels 1, 1 and 2 give a
                            ' Principal heading before the first row and a Secondary heading
                            ' before the third.
                            For Each _drloopDiagnosis In DtDiagnosis.Select("", "ICD_LEVEL")
                                If _drloopDiagnosis("ICD_LEVEL") = 2 And _blnHasSecondly = False Then
                                    _blnHasSecondly = True
                                    _Diagnosis += "<div class='SubText'>" & " Secondary Diagnosis " & "</div><br />"

                                ElseIf _drloopDiagnosis("ICD_LEVEL") = 1 Then
                                    If _blnHasPrincipal = False Then
                                        _Diagnosis += "<div class='SubText'>" & " Principal Diagnosis " & "</div><br />"
                                        _blnHasPrincipal = True
                                    End If

                                End If
                                _Diagnosis += "<article>"
                                ' Rows whose ICD_TYPE is 1 get a question mark before the code.
                                If _drloopDiagnosis("ICD_TYPE") = 1 Then
                                    _Diagnosis += "? "
                                End If
                                _Diagnosis = _Diagnosis & _drloopDiagnosis("ICD_CODE") & "</b> - " & _drloopDiagnosis("ICD_DESC") & " </article>"


                            Next
                            ' The free-text other diagnosis follows the coded rows under its own
                            ' heading, trimmed and HTML-encoded.
                            If _VisitData.IPOthrDiagnosis.Trim.Length > 0 Then
                                _Diagnosis += "<div class='SubText'>" & " Other " & "Diagnosis " & "</div><br />"
                                _Diagnosis += "<article style='word-break: break-word;'>"
                                _Diagnosis += HttpUtility.HtmlEncode(_VisitData.IPOthrDiagnosis.Trim)
                                _Diagnosis += "</article>"
                            End If

                            If DtDiagnosis.Rows.Count > 0 Or _VisitData.IPOthrDiagnosis.Trim.Length > 0 Then
                                _Diagnosis += "</div>"
                                _Diagnosis += "</div>"
                            End If

                        End If
                        If _Diagnosis <> "" Then
                            _sdata = _sdata.Replace("[Diagnosis]", _Diagnosis)
                        Else
                            _sdata = _sdata.Replace("[Diagnosis]", "")
                        End If
                    End If

                End If
            Else
                _sdata = _sdata.Replace("[Diagnosis]", "")
            End If


            Dim _Allergies As String = ""

            ' Medicine allergies and other allergies come from two calls that differ only in their
            ' last argument.
            If _sdata.IndexOf("[Allergies]") >= 0 Then
                _i = 1
                Dim _AllergiesBLL As AllergiesBLL
                _AllergiesBLL = New AllergiesBLL
                Dim DtMedicationAllergies As New DataTable
                DtMedicationAllergies = _AllergiesBLL.RetrieveAsDt(_currPtno, 50, "D")
                DtAllergies = _AllergiesBLL.RetrieveAsDt(_currPtno, 50, "X")

                ' A Nothing result for the medicine list leaves [Allergies] untouched.
                If DtMedicationAllergies Is Nothing Then
                Else
                    ' The panel opens when either list has rows. The close at the end uses the
                    ' same condition, so the markup balances.
                    If (DtMedicationAllergies.Rows.Count > 0 Or DtAllergies.Rows.Count > 0) Then
                        _Allergies += "<div class='TSDashBoard W98 LGBorder LGShadow '>"
                        _Allergies += "<h4 style='background-color: orange;'>" + "Allergies " + "</h4>"
                        _Allergies += "<div class='DashContent' style='margin-bottom: 0px;' >"
                    End If

                    If DtMedicationAllergies.Rows.Count > 0 Then
                        _Allergies += "<div class='SubText'>" & " Drug Allergies " & "</div><br />"
                    End If
                    ' Drug allergies are numbered from 1. Each shows the generic name, plus the
                    ' medicine item in parentheses when present, proper-cased and encoded. For
                    ' example "AMOXICILLIN" with a null item gives "1. Amoxicillin".
                    For Each _BLReader As DataRow In DtMedicationAllergies.Rows
                        _Allergies += "<article>"
                        _Allergies = _Allergies + CStr(_i) + ". " + HttpUtility.HtmlEncode(StrConv(CStr(_BLReader("GenericName") & IIf(IsDBNull(_BLReader("MedicineItem")), "", " (" & _BLReader("MedicineItem") & ") ")), VbStrConv.ProperCase)) & "</article>"
                        _i = _i + 1
                    Next

                    ' The counter restarts for each allergy type, so each group numbers from 1.
                    ' The _i = 1 test prints the group heading only once, taking it from the
                    ' ALGYTYPE of the group's first matching row.
                    _i = 1

                    ' The other-allergy table is scanned once for each ALLERGYTYPE value, in the
                    ' fixed order E, F, P, S, O. Rows with any other type value are not shown.
                    For Each _BLReader As DataRow In DtAllergies.Rows
                        If _BLReader("ALLERGYTYPE") = "E" Then
                            If _i = 1 Then
                                _Allergies &= "<div class='SubText'>" & " " & _BLReader("ALGYTYPE") & " " & "</div>" & "<br />"
                            End If

                            _Allergies += "<article>"
                            _Allergies = _Allergies + CStr(_i) + ". " + HttpUtility.HtmlEncode(StrConv(CStr(_BLReader("OtherAllergy")), VbStrConv.ProperCase)) + "</article>"
                            _i = _i + 1
                        End If
                    Next

                    _i = 1

                    For Each _DentalReader As DataRow In DtAllergies.Rows

                        If _DentalReader("ALLERGYTYPE") = "F" Then
                            If _i = 1 Then
                                _Allergies &= "<div class='SubText'>" & " " & _DentalReader("ALGYTYPE") & " " & "</div>" & "<br />"
                            End If
                            _Allergies += "<article>"
                            _Allergies = _Allergies + CStr(_i) + ". " + HttpUtility.HtmlEncode(StrConv(CStr(_DentalReader("OtherAllergy")), VbStrConv.ProperCase)) + "</article>"
                            _i = _i + 1
                        End If
                    Next

                    _i = 1

                    For Each rdDR As DataRow In DtAllergies.Rows
                        If rdDR("ALLERGYTYPE") = "P" Then
                            If _i = 1 Then
                                _Allergies &= "<div class='SubText'>" & " " & rdDR("ALGYTYPE") & " " & "</div>" & "<br />"
                            End If
                            _Allergies += "<article>"
                            _Allergies = _Allergies + CStr(_i) + ". " + HttpUtility.HtmlEncode(StrConv(CStr(rdDR("OtherAllergy")), VbStrConv.ProperCase)) + "</article>"
                            _i = _i + 1
                        End If
                    Next

                    _i = 1

                    For Each rdDR As DataRow In DtAllergies.Rows
                        If rdDR("ALLERGYTYPE") = "S" Then
                            If _i = 1 Then
                                _Allergies &= "<div class='SubText'>" & " " & rdDR("ALGYTYPE") & " " & "</div>" & "<br />"
                            End If
                            _Allergies += "<article>"
                            _Allergies = _Allergies + CStr(_i) + ". " + HttpUtility.HtmlEncode(StrConv(CStr(rdDR("OtherAllergy")), VbStrConv.ProperCase)) + "</article>"
                            _i = _i + 1
                        End If
                    Next

                    _i = 1

                    For Each rdDR As DataRow In DtAllergies.Rows
                        If rdDR("ALLERGYTYPE") = "O" Then
                            If _i = 1 Then
                                _Allergies &= "<div class='SubText'>" & " " & rdDR("ALGYTYPE") & " " & "</div>" & "<br />"
                            End If
                            _Allergies += "<article>"
                            _Allergies = _Allergies + CStr(_i) + ". " + HttpUtility.HtmlEncode(StrConv(CStr(rdDR("OtherAllergy")), VbStrConv.ProperCase)) + "</article>"
                            _i = _i + 1
                        End If
                    Next

                    If DtMedicationAllergies.Rows.Count > 0 Or DtAllergies.Rows.Count > 0 Then
                        _Allergies += "</div>"
                        _Allergies += "</div>"
                    End If

                    ' _Allergies is empty only when both lists are empty, and the placeholder is
                    ' then removed.
                    If _Allergies <> "" Then
                        _sdata = _sdata.Replace("[Allergies]", _Allergies)
                    Else
                        _sdata = _sdata.Replace("[Allergies]", "")
                    End If
                End If
            End If


            Dim _RecentVitals As String = ""
            If _sdata.IndexOf("[Vital Signs]") >= 0 Then

                Dim _IpVitalBll = New IPVitalSignsBLL()
                ' With a visit serial number, the vitals are read for that visit and its visit
                ' date. Otherwise they are read by inpatient number with no date.
                If (_VisitData.VisitSlNo IsNot Nothing) Then
                    DtVitals = _IpVitalBll.GetIPPatientVitals(_VisitData.VisitSlNo, _VisitData.VisitDate, "N", "")
                Else
                    DtVitals = _IpVitalBll.GetIPPatientVitals(_Ipno, Nothing, "N", "")
                End If
                ' If the vitals query returns Nothing, the placeholder stays. With an empty table,
                ' the panel, the table and the closing tags are all skipped, and the placeholder
                ' is replaced by an empty string.
                If Not (DtVitals Is Nothing) Then

                    If DtVitals.Rows.Count > 0 Then

                        _RecentVitals += "<div class='TSDashBoard W98 LGBorder LGShadow W98' style='overflow: visible'> "
                        _RecentVitals += "<h4>" + "Vital Signs" + "</h4>"
                        _RecentVitals += "<div class='DashContent' style='margin-bottom: 0px; overflow: visible'>"


                    End If


                    If DtVitals.Rows.Count > 0 Then
                        ' The header has 11 columns, and each data row below writes 11 cells in
                        ' the same order. Null values still get an empty cell, so the columns stay
                        ' aligned.
                        _RecentVitals += "<table class='TableData FS11 TableDataHover' style='width:100%;'>"
                        _RecentVitals += "<tr>"
                        _RecentVitals += "<td class='TableHead'>Time</td>"
                        _RecentVitals += "<td class='TableHead'>BP(mm/Hg)</td>"
                        _RecentVitals += "<td class='TableHead'>Pulse(/min)</td>"

                        ' The temperature heading follows the hospital setting: "C" shows Celsius,
                        ' and any other value shows Fahrenheit.
                        If (_MasSetDto.DefaultUnitOfTemp = "C") Then
                            _RecentVitals += "<td class='TableHead'>TMP(<sup>o</sup>C)</td>"

                        Else
                            _RecentVitals += "<td class='TableHead'>TMP(<sup>o</sup>F)</td>"

                        End If
                        _RecentVitals += "<td class='TableHead'>RSP(/min)</td>"
                        _RecentVitals += "<td class='TableHead'>SPCO<sub>2</sub>(%)</td>"
                        _RecentVitals += "<td class='TableHead'>PCO<sub>2</sub>(%)</td>"
                        _RecentVitals += "<td class='TableHead'>CVP(mm/H<sub>2</sub>O)</td>"

                        _RecentVitals += "<td class='TableHead'>ETCO<sub>2</sub>(%)</td>"
                        _RecentVitals += "<td class='TableHead'>HCO<sub>3</sub>(%)</td>"
                        _RecentVitals += "<td class='TableHead'>pH(mol/L)</td>"
                        _RecentVitals += "</tr>"


                        _i = 0

                        For Each _BLVitals As DataRow In DtVitals.Rows
                            _i = _i + 1
                            _RecentVitals += "<tr>"

                            _RecentVitals += "<td class='TableData'>"
                            ' Only the time of day is shown, so readings taken at the same clock
                            ' time on different days look alike.
                            _RecentVitals += objGenfunc.GetDateString(_BLVitals("VTD_DATE"), "hh:mm:ss tt")
                            _RecentVitals += "</td>"


                            ' The BP column shows the systolic value alone.
                            _RecentVitals += "<td class='TableData' style='text-align:center'>"
                            If Not IsDBNull(_BLVitals("SBP")) Then
                                _RecentVitals &= _BLVitals("SBP")
                            End If

                            _RecentVitals += "</td>"

                            _RecentVitals += "<td class='TableData' style='text-align:center'>"

                            If Not IsDBNull(_BLVitals("Pulse")) Then
                                _RecentVitals &= _BLVitals("Pulse")
                            End If

                            _RecentVitals += "</td>"


                            _RecentVitals += "<td class='TableData' style='text-align:center'>"

                            If Not IsDBNull(_BLVitals("Temperature")) Then
                                _RecentVitals &= _BLVitals("Temperature")

                            End If

                            _RecentVitals += "</td>"


                            _RecentVitals += "<td class='TableData' style='text-align:center'>"

                            If Not IsDBNull(_BLVitals("Respiration")) Then
                                _RecentVitals &= _BLVitals("Respiration")
                            End If

                            _RecentVitals += "</td>"

                            _RecentVitals += "<td class='TableData'style='text-align:center'>"
                            If Not IsDBNull(_BLVitals("SPO2")) Then
                                _RecentVitals &= _BLVitals("SPO2")

                            End If

                            _RecentVitals += "</td>"

                            _RecentVitals += "<td class='TableData'style='text-align:center'>"
                            If Not IsDBNull(_BLVitals("PCO2")) Then
                                _RecentVitals &= _BLVitals("PCO2")

                            End If
                            _RecentVitals += "</td>"
                            _RecentVitals += "<td class='TableData'style='text-align:center'>"
                            If Not IsDBNull(_BLVitals("CVP")) Then
                                _RecentVitals &= _BLVitals("CVP")

                            End If
                            _RecentVitals += "</td>"


                            _RecentVitals += "<td class='TableData'style='text-align:center'>"
                            If Not IsDBNull(_BLVitals("ETCO2")) Then
                                _RecentVitals &= _BLVitals("ETCO2")

                            End If
                            _RecentVitals += "</td>"


                            _RecentVitals += "<td class='TableData'style='text-align:center'>"
                            If Not IsDBNull(_BLVitals("HCO3")) Then
                                _RecentVitals &= _BLVitals("HCO3")

                            End If
                            _RecentVitals += "</td>"

                            _RecentVitals += "<td class='TableData'style='text-align:center'>"
                            If Not IsDBNull(_BLVitals("PH")) Then
                                _RecentVitals &= _BLVitals("PH")

                            End If

                            _RecentVitals += "</td>"


                            _RecentVitals += "</tr>"

                        Next
                        _RecentVitals += "</table>"
                    End If
                    If DtVitals.Rows.Count > 0 Then
                        _RecentVitals += "</div>"
                        _RecentVitals += "</div>"
                    End If

                    If _RecentVitals <> "" Then
                        _sdata = _sdata.Replace("[Vital Signs]", _RecentVitals)
                    Else
                        _sdata = _sdata.Replace("[Vital Signs]", "")
                    End If
                End If

            End If

            Dim _NurseNotesList As String = ""

            If _sdata.IndexOf("[Nurse Notes]") >= 0 Then
                Dim _IPNursingNotesBLL As IPNursingNotesBLL

                _IPNursingNotesBLL = New IPNursingNotesBLL
                ' The visit date is formatted and parsed back so that only its day part is kept
                ' before the nursing notes are requested.
                objGenfunc.ConvertToDate(_VisitData.VisitDate.ToString("dd/MM/yyyy"), _FrmDate, "dd/MM/yyyy")
                DtNurseNotes = _IPNursingNotesBLL.GetNursingNotes(_VisitData.VisitSlNo, _FrmDate, "ORA")
                If (Not DtNurseNotes Is Nothing) Then


                    ' The opening and closing panel tags share the row-count test, so they
                    ' balance. A Nothing result leaves [Nurse Notes] in place.
                    If DtNurseNotes.Rows.Count > 0 Then

                        _NurseNotesList += "<div class='TSDashBoard W98 LGBorder LGShadow' style='overflow: visible'> "
                        _NurseNotesList += "<h4>" + "Progress Notes : Nurses" + "</h4>"
                        _NurseNotesList += "<div class='DashContent' style='margin-bottom: 0px; overflow: visible'>"

                    End If

                    If DtNurseNotes.Rows.Count > 0 Then
                        _NurseNotesList += "<table class='TableData FS11 TableDataHover' style='width:100%;'>"
                        _NurseNotesList += "<tr>"

                        _NurseNotesList += "<td class='TableHead'>Time</td>"
                        _NurseNotesList += "<td class='TableHead'>Nurses Notes</td>"
                        _NurseNotesList += "<td class='TableHead'>Action Plan</td>"
                        _NurseNotesList += "<td class='TableHead'>Nurse</td>"

                        _NurseNotesList += "</tr>"
                        For Each _drNurseNotes As DataRow In DtNurseNotes.Rows

                            _NurseNotesList += "<tr>"
                            _NurseNotesList += "<td class='TableData'>"
                            _NurseNotesList += objGenfunc.GetDateString(CDate(_drNurseNotes("NTD_DATE")), "hh:mm:ss tt")
                            _NurseNotesList += "</td>"

                            _NurseNotesList += "<td class='TableData' style='word-break: break-word;'>"
                            If Not IsDBNull(_drNurseNotes("Nursing_Note")) Then
                                ' Note and action-plan text are HTML-encoded. The nurse name is
                                ' written as stored.
                                _NurseNotesList &= HttpUtility.HtmlEncode(Convert.ToString(_drNurseNotes("Nursing_Note")))
                            End If
                            _NurseNotesList += "</td>"

                            _NurseNotesList += "<td class='TableData'>"
                            If Not IsDBNull(_drNurseNotes("Planof_Action")) Then
                                _NurseNotesList &= HttpUtility.HtmlEncode(Convert.ToString(_drNurseNotes("Planof_Action")))
                            End If
                            _NurseNotesList += "</td>"

                            _NurseNotesList += "<td class='TableData'>"
                            If Not IsDBNull(_drNurseNotes("UseName")) Then
                                _NurseNotesList &= _drNurseNotes("UseName")

                            End If
                            _NurseNotesList += "</td>"
                            _NurseNotesList += "</tr>"
                        Next

                        _NurseNotesList += "</table>"
                    End If

                    If DtNurseNotes.Rows.Count > 0 Then
                        _NurseNotesList += "</div>"
                        _NurseNotesList += "</div>"
                    End If

                    If _NurseNotesList <> "" Then
                        _sdata = _sdata.Replace("[Nurse Notes]", _NurseNotesList)
                    Else
                        _sdata = _sdata.Replace("[Nurse Notes]", "")
                    End If
                End If

            End If

            Dim _MedicationList As String = ""
            _Index = 0
            If _sdata.IndexOf("[Prescription]") >= 0 Then

                Dim _IPMEdicineBLL As IPMedicineRequestBLL
                Dim activityItem As DataRow
                Dim _Count As Integer = 0

                Dim _Dosage As Double = 0
                Dim _AdvStatus As String = ""
                _IPMEdicineBLL = New IPMedicineRequestBLL
                ' Medicine requests are fetched only for a non-zero consultation key. Otherwise
                ' DtMedicationGroup stays Nothing, and the placeholder is replaced with an empty
                ' string below.
                If Val(_opKey) > 0 Then
                    DtMedicationGroup = _IPMEdicineBLL.GetMedicineRequest(_VisitData.OpnKey, "", False)
                End If
                If (DtMedicationGroup IsNot Nothing) Then

                    If DtMedicationGroup.Rows.Count > 0 Then

                        ' Unlike the other panels, the prescription panel has no h4 heading and
                        ' starts directly with its table.
                        _MedicationList += "<div class='TSDashBoard SixtyPerW LGBorder LGShadow W98'>"
                        _MedicationList += "<div class='DashContent' style='margin-bottom: 0px;' >"
                        _MedicationList += "<table class='TableData FS11 TableDataHover' style='width: 100%;'>"
                        _MedicationList += "<tr>"

                        _MedicationList += "<td class='TableHead'>Sl#</td>"
                        _MedicationList += "<td class='TableHead'>Medicine</td>"
                        _MedicationList += "<td class='TableHead'>Dosage</td>"
                        _MedicationList += "<td class='TableHead'>Frequency</td>"
                        _MedicationList += "<td class='TableHead'>Route</td>"
                        _MedicationList += "<td class='TableHead'>Period</td>"
                        _MedicationList += "<td class='TableHead'>Remarks</td>"
                        _MedicationList += "<td class='TableHead'>Status</td>"
                        _MedicationList += "</tr>"

                        For Each activityItem In DtMedicationGroup.Rows
                            _Count = _Count + 1
                            ' Val reads the leading number, so "2.5 ml" gives 2.5. Text without a
                            ' leading number gives 0, and a null dosage also shows 0.
                            If Not IsDBNull(activityItem("Dosage")) Then
                                _Dosage = Val(activityItem("Dosage"))
                            Else
                                _Dosage = 0
                            End If
                            _MedicationList += "<tr>"
                            _MedicationList += "<td class='TableData'>" & _Count & "</td>"
                            ' The medicine cell shows the proper-cased generic name followed by
                            ' the proper-cased medicine name in parentheses.
                            _MedicationList += "<td class='TableData'>" & StrConv(activityItem("GenericName"), VbStrConv.ProperCase) & " (" & StrConv(activityItem("MedicineName"), VbStrConv.ProperCase) & ")" & "</td>"
                            _MedicationList += "<td class='TableData' style='text-align:center'>" & _Dosage & " </td>"
                            _MedicationList &= "<td class='TableData'>" & IIf(IsDBNull(activityItem("Frequency")), "", activityItem("Frequency")) & "</td>"
                            _MedicationList &= "<td class='TableData'>" & IIf(IsDBNull(activityItem("Route")), "", activityItem("Route")) & "</td>"
                            ' The period cell always ends in " day(s)", even when the period is
                            ' null.
                            _MedicationList &= "<td class='TableData' style='text-align:center'>" & IIf(IsDBNull(activityItem("Period")), "", activityItem("Period")) & " day(s)</td>"
                            _MedicationList &= "<td class='TableData'>" & HttpUtility.HtmlEncode(Convert.ToString(activityItem("Remarks"))) & "</td>"
                            _AdvStatus = ""
                            ' Status codes 1, 2 and 3 map to Stop, Continue and Stop After Course.
                            ' Any other code leaves the cell blank.
                            If (activityItem("ADV_STATUS") = 1) Then
                                _AdvStatus = "Stop"
                            ElseIf (activityItem("ADV_STATUS") = 2) Then
                                _AdvStatus = "Continue"
                            ElseIf (activityItem("ADV_STATUS") = 3) Then
                                _AdvStatus = "Stop After Course"
                            End If
                            _MedicationList += "<td class='TableData'>" + _AdvStatus + "</td>"
                            _MedicationList += "</tr>"
                        Next
                        _MedicationList += "</table>"
                    End If
                    ' Other advice is added after the table. When there are no medicine rows, it
                    ' is emitted without the panel divs, since those open and close only when rows
                    ' exist.
                    If _VisitData.IPOthrAdvice.Trim.Length > 0 Then
                        _MedicationList += "<div class='SubText'>" & " Other Advices " & "</div><br />"
                        _MedicationList += "<article>"
                        _MedicationList += HttpUtility.HtmlEncode(_VisitData.IPOthrAdvice.Trim)
                        _MedicationList += "</article>"

                    End If
                    If DtMedicationGroup.Rows.Count > 0 Then
                        _MedicationList += "</div>"
                        _MedicationList += "</div>"
                    End If

                End If

                If _MedicationList <> "" Then
                    _sdata = _sdata.Replace("[Prescription]", _MedicationList)
                Else
                    _sdata = _sdata.Replace("[Prescription]", "")
                End If

            End If

            Dim _Investigations As String = ""
            If _sdata.IndexOf("[Doctors Orders]") >= 0 Then
                Dim _InvestigationBll As IPInvestigationBLL
                _InvestigationBll = New IPInvestigationBLL
                Dim _drloopInv As DataRow
                Dim DtInvestigation As DataTable

                Dim _counter As Integer
                Dim _date As DateTime

                DtInvestigation = New DataTable
                Dim _GroupBy As String = ""
                Dim _InvestigationType As String = ""

                ' Unlike the other key-based sections, this query runs even when the consultation
                ' key is zero.
                DtInvestigation = _InvestigationBll.LoadInvestigations(Val(_opKey), InvestigationDto.InvestigationType.None, Nothing, Nothing, Nothing, "")
                If DtInvestigation.Rows.Count > 0 Then

                    _Investigations += "<div class='TSDashBoard LGBorder LGShadow W60 W98'>"
                    _Investigations += "<h4>" + "Investigation Orders" + " <img src='../img/minimize16.png' border='0' class='DocMaximize FLR' title='Minimize View' /></h4>"
                    _Investigations += "<div class='DashContent' style='margin-bottom: 0px;' >"
                    _Investigations += "<br/>"

                    _Investigations += "<table class='TableData' style='width:100%;'>"
                    _Investigations += "<tr>"
                    _Investigations += "<th class='TableHead' align='left' style='width:5px;'>" & "Sl#" & "</th>"
                    _Investigations += "<th class='TableHead' align='left;'  style='text-align:left;' >" & "Time" & "</th>"
                    _Investigations += "<th class='TableHead' align='left;'  style='text-align:left;' >" & "Description" & "</th>"
                    _Investigations += "<th class='TableHead' align='left' style='' >" & "Remarks" & "</th>"

                    _Investigations += "</tr>"


                End If


                ' Sorting by PROCNAME, then by newest request first, groups the rows, and a bold
                ' header row is emitted whenever PROCNAME changes. For example, PROCEDURE,
                ' PROCEDURE, TREATMENT give one INVESTIGATIVE PROCEDURE header and one TREATMENT
                ' PROCEDURE header. Any other name is shown as is.
                For Each _drloopInv In DtInvestigation.Select("", "PROCNAME Asc,ReqDate desc")

                    If _drloopInv("PROCNAME") <> _GroupBy Then
                        _GroupBy = _drloopInv("PROCNAME")
                        _Investigations += "<tr>"
                        If _drloopInv("PROCNAME") = "PROCEDURE" Then
                            _InvestigationType = "INVESTIGATIVE PROCEDURE"
                        ElseIf _drloopInv("PROCNAME") = "TREATMENT" Then
                            _InvestigationType = "TREATMENT PROCEDURE"
                        Else
                            _InvestigationType = _drloopInv("PROCNAME")

                        End If
                        _Investigations += "<td class='TableData' style='color:#000203;font-weight:bold;text-align:left;padding:5px;box-shadow: 1px 1px 1px 1px rgb(174, 215, 235);' colspan='4' >" & _InvestigationType & "</td>"
                        _Investigations += "</tr>"
                        _Investigations += "<tr><td></td></tr>"

                    End If


                    ' The serial counter starts at 0 and is never reset, so numbering runs across
                    ' groups. Three rows in two groups are numbered 1, 2 and 3.
                    _counter = _counter + 1
                    _Investigations += "<tr>"
                    _Investigations += "<td class='TableData'>" & _counter & "</td>"

                    ' The request date is parsed with a 12-hour pattern, and only its time of day
                    ' is shown in the next cell.
                    objGenfunc.ConvertToDate(_drloopInv("ReqDate"), _date, "dd/MM/yyyy hh:mm:ss tt")


                    ' Invariant culture keeps the AM and PM designators the same whatever the
                    ' server culture is.
                    _Investigations += "<td class='TableData' style='text-align:left;'>" & _date.ToString("hh:mm:ss tt", CultureInfo.InvariantCulture) & "</td>"
                    _Investigations += "<td class='TableData' style='text-align:left;'>" & StrConv(_drloopInv("Description"), VbStrConv.ProperCase) & "</td>"
                    _Investigations &= "<td class='TableData' style='word-break:break-word;'>" & HttpUtility.HtmlEncode(Convert.ToString(_drloopInv("Remarks"))) & "</td>"

                    _Investigations += "</tr>"
                Next


                If DtInvestigation.Rows.Count > 0 Then
                    _Investigations += "</table>"
                End If

                ' Other investigation text is added whether or not there are order rows. The
                ' length test does not trim, so text made only of spaces still shows the block.
                If _VisitData.IPOthrInvestigation.Length > 0 Then
                    _Investigations += "<table style='width:100%;margin-top:10px;margin-bottom:10px;'>"
                    _Investigations += "<tr>"
                    _Investigations += "<td class='TableData' style='width:50%;font-weight:bold;font-size:12px;color:Maroon;border-bottom:1px solid silver;'>" & "Other&nbsp;Investigations&nbsp;:&nbsp;" & "</td>"

                    _Investigations += "</tr>"

                    _Investigations += "<tr>"
                    _Investigations += "<td colspan='2' class='TableData' style='width:50%;font-weight:bold;font-size:12px;text-align:left;color:Maroon;word-break:break-word;'>" & HttpUtility.HtmlEncode(_VisitData.IPOthrInvestigation) & "</td>"

                    _Investigations += "</tr>"

                    _Investigations += "</table>"
                End If
                If DtInvestigation.Rows.Count > 0 Then
                    _Investigations += "</div>"
                    _Investigations += "</div>"
                End If

                ' Reaching this point always fills [Doctors Orders], with an empty string when
                ' nothing was built.
                If _Investigations <> "" Then
                    _sdata = _sdata.Replace("[Doctors Orders]", _Investigations)
                Else
                    _sdata = _sdata.Replace("[Doctors Orders]", "")
                End If

            End If

            Dim _DoctorsNote As String = ""


            If _sdata.IndexOf("[Progress Notes]") >= 0 Then
                ' Rounds are fetched only for a non-zero key. Without them DtCarePlan stays
                ' Nothing, and [Progress Notes] is left in place.
                If Val(_opKey) > 0 Then
                    DtCarePlan = _objpBLL.GetRoundsofDoctor(_VisitData.OpnKey, _VisitData.PatientNo, 0, "S", "", "", "", "N")
                End If
                If (DtCarePlan IsNot Nothing) Then
                    If DtCarePlan.Rows.Count > 0 Then

                        _DoctorsNote += "<div class='TSDashBoard W98 LGBorder LGShadow W98'>"
                        _DoctorsNote += "<h4>" + "Progress Notes : Doctor " + "</h4>"
                        _DoctorsNote += "<div class='DashContent' style='margin-bottom: 0px;' >"
                        _DoctorsNote += "<br/>"

                        _DoctorsNote += "<br/>"
                        _DoctorsNote += "<table class='TableData FS11 TableDataHover' style='width: 100%;'>"
                        _DoctorsNote += "<tr>"

                        _DoctorsNote += "<td class='TableHead'>" & "Date" & "</td>"
                        _DoctorsNote += "<td class='TableHead'>" & "Rounds Visit Time" & "</td>"
                        _DoctorsNote += "<td class='TableHead'>" & "Doctor Notes" & "</td>"
                        _DoctorsNote += "<td class='TableHead'>" & "Remarks" & "</td>"
                        _DoctorsNote += "<td class='TableHead'>" & "Prepared By" & "</td>"
                        _DoctorsNote += "</tr>"


                        _Index = 0
                        For Each activityItem As DataRow In DtCarePlan.Rows
                            _DoctorsNote += "<tr>"


                            _DoctorsNote += "<td class='TableData'>"
                            ' The rounds date is preferred, with the VSD_DATE column as the
                            ' fallback. With both null the cell is empty. The same choice drives
                            ' the time column next to it.
                            If Not IsDBNull(activityItem("IRD_ROUNDSDATE")) Then
                                _DoctorsNote += objGenfunc.GetDateString(CDate(activityItem("IRD_ROUNDSDATE")), "dd/MM/yyyy")
                            ElseIf Not IsDBNull(activityItem("VSD_DATE")) Then
                                _DoctorsNote += objGenfunc.GetDateString(CDate(activityItem("VSD_DATE")), "dd/MM/yyyy")
                            End If

                            _DoctorsNote += "</td>"


                            _DoctorsNote += "<td class='TableData'>"
                            If Not IsDBNull(activityItem("IRD_ROUNDSDATE")) Then
                                _DoctorsNote += objGenfunc.GetDateString(CDate(activityItem("IRD_ROUNDSDATE")), "hh:mm:ss tt")
                            ElseIf Not IsDBNull(activityItem("VSD_DATE")) Then
                                _DoctorsNote += objGenfunc.GetDateString(CDate(activityItem("VSD_DATE")), "hh:mm:ss tt")
                            End If

                            _DoctorsNote += "</td>"

                            _DoctorsNote += "<td class='TableData'>"


                            ' The note cell joins the round findings with commas, each non-null
                            ' value followed by one. Drainage also takes its volume when that is
                            ' above zero. For example pain "Mild", sleep "Good", drainage "Nil"
                            ' with volume 0 and dressing "Dry" give "Mild,Good,Nil,Dry,". A volume
                            ' of 50 instead gives "Mild,Good,Nil - 50 ML,Dry,".
                            If Not IsDBNull(activityItem("IRC_PAIN")) Then
                                _DoctorsNote &= HttpUtility.HtmlEncode(Convert.ToString(activityItem("IRC_PAIN"))) & ","
                            End If
                            If Not IsDBNull(activityItem("IRC_SLEEP")) Then
                                _DoctorsNote &= HttpUtility.HtmlEncode(Convert.ToString(activityItem("IRC_SLEEP"))) & ","
                            End If
                            If Not IsDBNull(activityItem("IRC_MOTION")) Then
                                _DoctorsNote &= HttpUtility.HtmlEncode(Convert.ToString(activityItem("IRC_MOTION"))) & ","
                            End If
                            If Not IsDBNull(activityItem("IRC_URINE")) Then
                                _DoctorsNote &= HttpUtility.HtmlEncode(Convert.ToString(activityItem("IRC_URINE"))) & ","
                            End If
                            If Not IsDBNull(activityItem("IRC_DRAINAGE")) Then
                                _DoctorsNote &= HttpUtility.HtmlEncode(Convert.ToString(activityItem("IRC_DRAINAGE")))
                            End If
                            If Not IsDBNull(activityItem("IRN_DRAINAGEVOL")) Then
                                If activityItem("IRN_DRAINAGEVOL") > 0 Then
                                    _DoctorsNote &= " - " & activityItem("IRN_DRAINAGEVOL") & " ML,"
                                Else
                                    _DoctorsNote += ","
                                End If

                            Else
                                _DoctorsNote += ","
                            End If
                            If Not IsDBNull(activityItem("IRC_DRESSING")) Then
                                _DoctorsNote &= HttpUtility.HtmlEncode(Convert.ToString(activityItem("IRC_DRESSING"))) & ","
                            End If


                            _DoctorsNote += "</b> "
                            _DoctorsNote += "</td>"



                            _DoctorsNote += "<td class='TableData'  style='word-break: break-word;'>"
                            ' Remarks are HTML-encoded. The preparer's name in the next cell is
                            ' written as stored.
                            If Not IsDBNull(activityItem("IRC_REMARKS")) Then
                                _DoctorsNote &= HttpUtility.HtmlEncode(Convert.ToString(activityItem("IRC_REMARKS")))

                            End If
                            _DoctorsNote += "</td>"


                            _DoctorsNote += "<td class='TableData'>"
                            If Not IsDBNull(activityItem("DOC_NAME")) Then
                                _DoctorsNote &= activityItem("DOC_NAME")
                            End If
                            _DoctorsNote += "</td>"

                            _DoctorsNote += "</tr>"


                        Next

                        _DoctorsNote += "</table>"


                    End If
                    If DtCarePlan.Rows.Count > 0 Then
                        _DoctorsNote += "</div>"
                        _DoctorsNote += "</div>"
                    End If
                    ' When the query returned no rows, _DoctorsNote is empty and the placeholder
                    ' is removed.
                    If _DoctorsNote <> "" Then
                        _sdata = _sdata.Replace("[Progress Notes]", _DoctorsNote)
                    Else
                        _sdata = _sdata.Replace("[Progress Notes]", "")
                    End If
                End If

            End If


            Dim _CarePlan As String = ""


            ' Care Plan runs the same rounds query again with the same arguments, so it works on
            ' the same rows as Progress Notes.
            If _sdata.IndexOf("[Care Plan]") >= 0 Then
                Dim _roundsBLL As New IpPatientRoundsBLL


                If Val(_opKey) > 0 Then
                    DtCarePlan = _objpBLL.GetRoundsofDoctor(_VisitData.OpnKey, _VisitData.PatientNo, 0, "S", "", "", "", "N")

                End If

                If (DtCarePlan IsNot Nothing) Then
                    If (DtCarePlan.Rows.Count > 0) Then
                        ' The header is written only when at least one row has care-plan content
                        ' by this filter. The same filter decides the closing table and div tags
                        ' below, so the markup balances.
                        If (DtCarePlan.Select("IRC_DIET is not null or irn_painscore<>0 or irc_nutrition  is not null or irc_posted  is not null or irc_desired  is not null", "").Length > 0) Then

                            _CarePlan += "<div class='TSDashBoard W98 LGBorder LGShadow W98'>"
                            _CarePlan += "<h4>" + "Care Plan" + "</h4>"
                            _CarePlan += "<div class='DashContent' style='margin-bottom: 0px;' >"
                            _CarePlan += "<br/>"

                            _CarePlan += "<br/>"
                            _CarePlan += "<table class='TableData FS11 TableDataHover' style='width: 100%;'>"
                            _CarePlan += "<tr>"

                            _CarePlan += "<td class='TableHead'>" & "Date" & "</td>"
                            _CarePlan += "<td class='TableHead'>" & "Rounds Visit Time" & "</td>"
                            _CarePlan += "<td class='TableHead'>" & "Diet" & "</td>"
                            _CarePlan += "<td class='TableHead'>" & " Pain Score" & "</td>"
                            _CarePlan += "<td class='TableHead'>" & "Nutrition" & "</td>"
                            _CarePlan += "<td class='TableHead'>" & "Posted For" & "</td>"
                            _CarePlan += "<td class='TableHead'>" & " Desired Outcome" & "</td>"
                            _CarePlan += "<td class='TableHead'>" & " Prepared By" & "</td>"

                            _CarePlan += "</tr>"
                        End If
                        _Index = 0
                        For Each activityItem As DataRow In DtCarePlan.Rows
                            ' Each row is tested with the same fields as the filter, so rounds
                            ' that carry only progress-note findings do not appear in this table.
                            If (Not IsDBNull(activityItem("IRC_DIET"))) Or (val(activityItem("irn_painscore")) <> 0) _
                                Or (Not IsDBNull(activityItem("irc_nutrition"))) Or (Not IsDBNull(activityItem("irc_posted"))) _
                                Or (Not IsDBNull(activityItem("irc_desired"))) Then
                                _Index = _Index + 1
                                _CarePlan += "<tr>"


                                _CarePlan += "<td class='TableData' >"
                                If Not IsDBNull(activityItem("IRD_ROUNDSDATE")) Then
                                    _CarePlan += objGenfunc.GetDateString(CDate(activityItem("IRD_ROUNDSDATE")), "dd/MM/yyyy")
                                ElseIf Not IsDBNull(activityItem("VSD_DATE")) Then
                                    _CarePlan += objGenfunc.GetDateString(CDate(activityItem("VSD_DATE")), "dd/MM/yyyy")
                                End If

                                _CarePlan += "</td>"

                                _CarePlan += "<td class='TableData' >"
                                If Not IsDBNull(activityItem("IRD_ROUNDSDATE")) Then
                                    _CarePlan += objGenfunc.GetDateString(CDate(activityItem("IRD_ROUNDSDATE")), "hh:mm:ss tt")
                                ElseIf Not IsDBNull(activityItem("VSD_DATE")) Then
                                    _CarePlan += objGenfunc.GetDateString(CDate(activityItem("VSD_DATE")), "hh:mm:ss tt")
                                End If
                                _CarePlan += "</td>"


                                _CarePlan += "<td class='TableData'>"
                                If Not IsDBNull(activityItem("IRC_DIET")) Then
                                    _CarePlan &= HttpUtility.HtmlEncode(Convert.ToString(activityItem("IRC_DIET")))
                                End If
                                _CarePlan += "</td>"

                                _CarePlan += "<td class='TableData'>"
                                If Not IsDBNull(activityItem("irn_painscore")) Then
                                    ' A pain score of 0 leaves the cell blank and 11 shows NA. Any
                                    ' other score is shown as stored, so 7 shows 7.
                                    If activityItem("irn_painscore") = 0 Then
                                        _CarePlan += ""
                                    ElseIf activityItem("irn_painscore") = 11 Then
                                        _CarePlan += "NA"
                                    Else
                                        _CarePlan &= activityItem("irn_painscore")
                                    End If
                                End If

                                _CarePlan += "</td>"

                                _CarePlan += "<td class='TableData'>"
                                If Not IsDBNull(activityItem("irc_nutrition")) Then
                                    _CarePlan &= HttpUtility.HtmlEncode(Convert.ToString(activityItem("irc_nutrition")))
                                End If
                                _CarePlan += "</td>"

                                _CarePlan += "<td class='TableData'>"
                                If Not IsDBNull(activityItem("irc_posted")) Then
                                    _CarePlan &= HttpUtility.HtmlEncode(Convert.ToString(activityItem("irc_posted")))
                                End If
                                _CarePlan += "</td>"

                                _CarePlan += "<td class='TableData'>"
                                If Not IsDBNull(activityItem("irc_desired")) Then
                                    _CarePlan &= HttpUtility.HtmlEncode(Convert.ToString(activityItem("irc_desired")))
                                End If
                                _CarePlan += "</td>"

                                _CarePlan += "<td class='TableData'>"
                                If Not IsDBNull(activityItem("DOC_NAME")) Then
                                    _CarePlan &= activityItem("DOC_NAME")
                                End If
                                _CarePlan += "</td>"

                                _CarePlan += "</tr>"
                            End If

                        Next

                        If (DtCarePlan.Select("IRC_DIET is not null or irn_painscore<>0 or irc_nutrition  is not null or irc_posted  is not null or irc_desired  is not null", "").Length > 0) Then
                            _CarePlan += "</table>"
                        End If

                    End If
                    If (DtCarePlan.Select("IRC_DIET is not null or irn_painscore<>0 or irc_nutrition  is not null or irc_posted  is not null or irc_desired  is not null", "").Length > 0) Then
                        _CarePlan += "</div>"
                        _CarePlan += "</div>"
                    End If
                    ' When rounds exist but none carry care-plan content, _CarePlan stays empty
                    ' and the placeholder is removed.
                    If _CarePlan <> "" Then
                        _sdata = _sdata.Replace("[Care Plan]", _CarePlan)
                    Else
                        _sdata = _sdata.Replace("[Care Plan]", "")
                    End If
                End If
            End If

            Dim _VitalsAnaestheticMachine As String = ""
            If _sdata.IndexOf("[Vitals Anaesthetic Machine]") >= 0 Then
                Dim _IpVitalBll = New IPVitalSignsBLL()
                Dim _FrmDateTime As Date
                Dim _FrmDateString As String
                Dim _ToDateTime As Date
                ' The default window runs from one second after midnight today up to the current
                ' moment.
                _FrmDateString = System.DateTime.Now.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:01 AM"
                objGen.ConvertToDate(_FrmDateString, _FrmDateTime, "dd/MM/yyyy hh:mm:ss tt")
                _ToDateTime = System.DateTime.Now

                ' Both strings are parsed when neither is Nothing, so an empty string counts as
                ' given. A parse failure throws, and the outer handler logs it before returning
                ' the partly filled template.
                If (Not IsNothing(_FromDate)) And (Not IsNothing(_ToDate)) Then
                    If (objGen.ConvertToDate(_FromDate, _FrmDateTime, "dd/MM/yyyy hh:mm tt") = False) Then
                        Throw New Exception("From Date Format Error")
                    End If
                    If (objGen.ConvertToDate(_ToDate, _ToDateTime, "dd/MM/yyyy hh:mm tt") = False) Then
                        Throw New Exception("To Date Format Error")
                    End If
                End If

                ' As with the regular vitals, the visit serial number is used when present, and
                ' otherwise the inpatient number is used.
                If (_VisitData.VisitSlNo IsNot Nothing) Then
                    DtVitals = _IpVitalBll.GetVitalSignsAnaestheticMachine(_VisitData.VisitSlNo, _FrmDateTime, _ToDateTime, False)
                Else
                    DtVitals = _IpVitalBll.GetVitalSignsAnaestheticMachine(_Ipno, _FrmDateTime, _ToDateTime, False)
                End If


                If Not (DtVitals Is Nothing) Then

                    If DtVitals.Rows.Count > 0 Then

                        _VitalsAnaestheticMachine += "<div class='TSDashBoard W98 LGBorder LGShadow W98' style='overflow: visible'> "
                        ' The heading shows the window actually used, in invariant dd/MM/yyyy
                        ' hh:mm:ss tt form.
                        _VitalsAnaestheticMachine += "<h4>" + "Vital Signs(Anaesthetic Machine, " + _FrmDateTime.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) + " to " + _ToDateTime.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) + ") " + "</h4>"
                        _VitalsAnaestheticMachine += "<div class='DashContent' style='margin-bottom: 0px; overflow: visible'>"

                    End If

                    If DtVitals.Rows.Count > 0 Then
                        _VitalsAnaestheticMachine += "<table class='TableData FS11 TableDataHover' style='width:100%;'>"
                        _VitalsAnaestheticMachine += "<tr>"
                        _VitalsAnaestheticMachine += "<td class='TableHead'>Date</td>"
                        _VitalsAnaestheticMachine += "<td class='TableHead'>BP(mm/Hg)</td>"
                        _VitalsAnaestheticMachine += "<td class='TableHead'>Pulse(/min)</td>"
                        If (_MasSetDto.DefaultUnitOfTemp = "C") Then
                            _VitalsAnaestheticMachine += "<td class='TableHead'>TMP(<sup>o</sup>C)</td>"
                        Else
                            _VitalsAnaestheticMachine += "<td class='TableHead'>TMP(<sup>o</sup>F)</td>"

                        End If
                        _VitalsAnaestheticMachine += "<td class='TableHead'>SpO2(%)</td>"
                        _VitalsAnaestheticMachine += "<td class='TableHead'>BIS</td>"

                        _VitalsAnaestheticMachine += "</tr>"

                        _i = 0

                        For Each _BLVitals As DataRow In DtVitals.Rows
                            _i = _i + 1
                            _VitalsAnaestheticMachine += "<tr>"

                            _VitalsAnaestheticMachine += "<td class='TableData'>"
                            ' Unlike the regular vitals table, this column shows the full reading
                            ' date and time.
                            _VitalsAnaestheticMachine += objGenfunc.GetDateString(CDate(_BLVitals("VitalsReadDate")), "dd/MM/yyyy hh:mm:ss tt")
                            _VitalsAnaestheticMachine += "</td>"

                            _VitalsAnaestheticMachine += "<td class='TableData' style='text-align:center'>"
                            If Not IsDBNull(_BLVitals("SBP")) Then
                                _VitalsAnaestheticMachine &= _BLVitals("SBP")
                            End If
                            ' BP is written as systolic/diastolic, with the slash present when
                            ' either value exists. For example, 120 with a null diastolic gives
                            ' "120/".
                            If (Not IsDBNull(_BLVitals("SBP")) Or (Not IsDBNull(_BLVitals("DBP")))) Then
                                _VitalsAnaestheticMachine += "/"
                            End If
                            If Not IsDBNull(_BLVitals("DBP")) Then
                                _VitalsAnaestheticMachine &= _BLVitals("DBP")
                            End If
                            _VitalsAnaestheticMachine += "</td>"

                            _VitalsAnaestheticMachine += "<td class='TableData' style='text-align:center'>"
                            If Not IsDBNull(_BLVitals("Pulse")) Then
                                _VitalsAnaestheticMachine &= _BLVitals("Pulse")
                            End If
                            _VitalsAnaestheticMachine += "</td>"

                            _VitalsAnaestheticMachine += "<td class='TableData' style='text-align:center'>"
                            ' The temperature column follows the unit setting: Celsius reads the
                            ' Temperature column, and any other setting reads FarenHeat, matching
                            ' the heading.
                            If (_MasSetDto.DefaultUnitOfTemp = "C") Then
                                If Not IsDBNull(_BLVitals("Temperature")) Then


                                    _VitalsAnaestheticMachine &= _BLVitals("Temperature")
                                End If


                            Else
                                If Not IsDBNull(_BLVitals("FarenHeat")) Then


                                    _VitalsAnaestheticMachine &= _BLVitals("FarenHeat")
                                End If


                            End If
                            _VitalsAnaestheticMachine += "</td>"

                            _VitalsAnaestheticMachine += "<td class='TableData'style='text-align:center'>"
                            If Not IsDBNull(_BLVitals("SPO2")) Then
                                _VitalsAnaestheticMachine &= _BLVitals("SPO2")

                            End If
                            _VitalsAnaestheticMachine += "</td>"

                            'Insert td for BIS value
                            _VitalsAnaestheticMachine += "<td class='TableData'style='text-align:center'>"
                            If Not IsDBNull(_BLVitals("Bis")) Then
                                _VitalsAnaestheticMachine &= _BLVitals("Bis")

                            End If
                            _VitalsAnaestheticMachine += "</td>"

                            _VitalsAnaestheticMachine += "</tr>"

                        Next

                        _VitalsAnaestheticMachine += "</table>"
                    End If

                    If DtVitals.Rows.Count > 0 Then
                        _VitalsAnaestheticMachine += "</div>"
                        _VitalsAnaestheticMachine += "</div>"
                    End If

                    ' An empty result removes [Vitals Anaesthetic Machine]. A Nothing result from
                    ' the query leaves the placeholder in place.
                    If _VitalsAnaestheticMachine <> "" Then
                        _sdata = _sdata.Replace("[Vitals Anaesthetic Machine]", _VitalsAnaestheticMachine)
                    Else
                        _sdata = _sdata.Replace("[Vitals Anaesthetic Machine]", "")
                    End If
                End If

            End If
            ' Any section whose placeholder is absent, or whose query returned Nothing, leaves
            ' that part of the template unchanged.
            Return _sdata
        Catch ex As Exception
            Dim _AppSettings As New SqlDataLayer.AppSettings
            ' The log line carries only the method name and the exception message.
            _AppSettings.SaveTextToFile("getCovertedDataIP:" + ex.Message)
            ' _sdata keeps every replacement made before the failure, so the caller gets a partly
            ' filled template rather than an exception.
            Return _sdata
        End Try


    End Function
#End Region
End Class
