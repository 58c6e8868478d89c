' Business layer for inpatient doctor visits. Most methods create a new InPatientVisitDAL for each
' call and pass their arguments straight through, so the class keeps no state between calls.
' Insert and edit first set the visit DTO's insurance serial number from InPatientDAL, based on
' the DTO's insurance flag. DocVisitCharge holds the real logic. It counts the patient's earlier
' visits to the doctor, reads the patient's scheme code through InPatientBLL, and picks a fee,
' discount and co-payment through a chain of fallbacks, returning one row of formatted strings.
' Four methods log exception messages through AppSettings.SaveTextToFile and return a sentinel
' instead of throwing.
Imports System.Data
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core

Public Class InPatientVisitBLL
#Region "Methods"
    ''' <summary>
    ''' The condition defaults to an empty string and is handed to the DAL unchanged, so how an
    ''' empty condition filters is decided there.
    ''' </summary>
    Public Function GetVisitTypeAsDt(Optional ByVal spsilCondition As String = "") As DataTable
        Dim objData As New InPatientVisitDAL
        Return objData.GetVisitTypeAsDt(spsilCondition)
    End Function

    Public Function CheckActFeeData(ByVal pt_no As String, ByVal doCode As String) As DataTable
        Dim objData As New InPatientVisitDAL
        Return objData.CheckActFeeData(pt_no, doCode)

    End Function

    ''' <summary>
    ''' VsdDate defaults to an empty string and is forwarded as is, together with the patient,
    ''' doctor and visit-type codes used for the duplicate lookup.
    ''' </summary>
    Public Function CheckDuplicateEntry(ByVal ip_no As String, ByVal doCode As String, ByVal VSCODE As String, Optional ByVal VsdDate As String = "") As DataTable
        Dim objData As New InPatientVisitDAL
        Return objData.CheckDuplicateEntry(ip_no, doCode, VSCODE, VsdDate)
    End Function

    Public Function DoctorGroupCheck(ByVal InPatientCode As String, ByVal DocCode As String) As String
        Dim objData As New InPatientVisitDAL
        Return objData.DoctorGroupCheck(InPatientCode, DocCode)
    End Function

    Public Function getVisitDoctorAsDt() As DataTable
        Dim objData As New InPatientVisitDAL
        Return objData.getVisitDoctorAsDt
    End Function

    ''' <summary>
    ''' Changes the caller's DTO: InsurSlNo is always overwritten before the insert, so any value
    ''' the caller set is replaced. Any exception is logged and the string "False" is returned, so
    ''' callers must check the returned string rather than catch exceptions.
    ''' </summary>
    Public Function insertIPVisit(ByVal InPatVisitDto As InPatientVisitDto, Optional ByVal Hocode As String = "", Optional ByVal creditLmtPntNo As String = "") As String
        Try

            Dim objData As New InPatientVisitDAL
            ' An insured visit takes the patient's insurance serial from InPatientDAL, with an
            ' empty second argument. An uninsured visit gets an empty serial, so no earlier value
            ' is carried into the insert.
            If InPatVisitDto.InsurStatus Then
                Dim objIPData As New InPatientDAL
                InPatVisitDto.InsurSlNo = objIPData.getInPatientInsurNo(InPatVisitDto.InPatientNo, "")

            Else
                InPatVisitDto.InsurSlNo = ""

            End If

            Return objData.insertIPVisit(InPatVisitDto, Hocode, creditLmtPntNo)
        Catch ex As Exception
            ' A failure in either the serial lookup or the insert is logged under the same
            ' getInPatientInsurNo label.
            Dim appSet As New AppSettings
            appSet.SaveTextToFile("InPatientVisitBLL getInPatientInsurNo:" + ex.Message, Nothing, "", "")
            Return "False"
        End Try
    End Function

    ''' <summary>
    ''' Applies the same insurance-serial rule as insertIPVisit but has no Try block, so exceptions
    ''' from the lookup or the update reach the caller.
    ''' </summary>
    Public Function EditPatientVisit(ByVal InPatVisitDto As InPatientVisitDto, Optional ByVal creditLmtPntNo As String = "") As String
        Dim objData As New InPatientVisitDAL

        If InPatVisitDto.InsurStatus Then
            Dim objIPData As New InPatientDAL
            InPatVisitDto.InsurSlNo = objIPData.getInPatientInsurNo(InPatVisitDto.InPatientNo, "")
        Else
            InPatVisitDto.InsurSlNo = ""

        End If

        Return objData.EditPatientVisit(InPatVisitDto, creditLmtPntNo)
    End Function

    ''' <summary>
    ''' Plain pass-through; the doctor fee arrives as a string and is forwarded without parsing or
    ''' checks.
    ''' </summary>
    Public Function CancelPatientVisit(ByVal OutLetCode As String, ByVal VisitSlno As String, ByVal PtNo As String, ByVal DrFee As String, ByVal Reason As String, Optional ByVal creditLmtPntNo As String = "") As String
        Dim objData As New InPatientVisitDAL

        Return objData.CancelPatientVisit(OutLetCode, VisitSlno, PtNo, DrFee, Reason, creditLmtPntNo)
    End Function

    ''' <summary>
    ''' Builds the fee quote for one doctor visit. The prior visit count selects first-visit or
    ''' repeat-visit fees, and the patient's scheme code selects the scheme tariff or the doctor's
    ''' own tariff. Returns Nothing if anything throws.
    ''' </summary>
    Public Function DocVisitCharge(ByVal DoCode As String, ByVal InPatCode As String, ByVal VsCode As String) As DataTable
        Try

            Dim objData As New InPatientVisitDAL

            Dim objDat As New InPatientBLL
            Dim objTariff As DataTable
            Dim CoPayAmount As Double = 0
            Dim DiscountPersent As Double = 0
            Dim DiscountAmount As Double = 0
            Dim FstVisitRate As Double = 0
            Dim CoPayPersent As Double = 0
            Dim CoPayBasedOn As String = ""
            Dim ScCode As String = ""
            Dim daCode As String = ""
            Dim dcCode As String = ""
            Dim disAth As String = ""
            Dim disCat As String = ""
            Dim scheme As String = "N"
            ' In every branch below, a count of zero means first-visit pricing and a positive
            ' count means repeat-visit pricing.
            Dim VisitCount As Integer = PatientVisitedCount(InPatCode, DoCode)
            Dim strSchFlagSP As String

            ' The patient record is read only for its scheme code; a DBNull code is treated the
            ' same as no scheme.
            objTariff = objDat.GetInPatientInfo(InPatCode)
            If Not IsDBNull(objTariff.Rows(0).Item("ScCode")) Then
                ScCode = objTariff.Rows(0).Item("ScCode")
            End If
            ' The no-scheme path sets only the rate. Discount, co-payment and the authority and
            ' category fields keep their defaults, and the scheme flag stays "N".
            If ScCode = "" Then
                If VisitCount > 0 Then
                    objTariff = objData.DocVisitCharge(DoCode, VsCode)
                    If objTariff.Rows.Count > 0 Then
                        If Not IsDBNull(objTariff.Rows(0).Item("SecVisitRate")) Then
                            FstVisitRate = objTariff.Rows(0).Item("SecVisitRate")
                        Else
                            FstVisitRate = 0
                        End If
                    End If
                    ' A repeat visit with no second-visit rate falls back to FindVisitRateSp. That
                    ' method returns a string, and an empty string is read as a rate of 0.
                    If FstVisitRate = 0 Then

                        strSchFlagSP = objData.FindVisitRateSp(VsCode, DoCode)
                        If strSchFlagSP <> "" Then
                            FstVisitRate = Convert.ToDouble(strSchFlagSP)
                        Else
                            FstVisitRate = 0
                        End If
                    End If
                ElseIf VisitCount = 0 Then
                    strSchFlagSP = objData.FindVisitRateSp(VsCode, DoCode)
                    If strSchFlagSP <> "" Then
                        FstVisitRate = Convert.ToDouble(strSchFlagSP)
                    Else
                        FstVisitRate = 0
                    End If

                End If
            Else
                ' Repeat visit under a scheme: the scheme's second-visit fee, discount and
                ' co-payment percentages are used first.
                If VisitCount > 0 Then
                    objTariff.Dispose()
                    objTariff.Dispose()

                    objTariff = objData.DocVisitChargeByScheme(DoCode, ScCode, VsCode)
                    If objTariff.Rows.Count > 0 Then
                        If Not IsDBNull(objTariff.Rows(0).Item("SecVisitFee")) Then
                            FstVisitRate = Convert.ToDouble(objTariff.Rows(0).Item("SecVisitFee"))
                        End If

                        If Not IsDBNull(objTariff.Rows(0).Item("SecDiscountPercent")) Then
                            DiscountPersent = Convert.ToDouble(objTariff.Rows(0).Item("SecDiscountPercent"))

                        End If
                        If Not IsDBNull(objTariff.Rows(0).Item("SecCopayPercent")) Then
                            CoPayPersent = Convert.ToDouble(objTariff.Rows(0).Item("SecCopayPercent"))

                        End If
                        CoPayBasedOn = "N"
                        ' The scheme flag is copied as is from SchemeVisitFee and ends up in the
                        ' output column of the same name.
                        scheme = objTariff.Rows(0).Item("SchemeVisitFee")
                        ' Example: a fee of 1000 with a 10 percent discount gives 1000 × 10 × 0.01
                        ' = 100.
                        If DiscountPersent > 0 Then
                            DiscountAmount = (FstVisitRate * DiscountPersent) * 0.01
                        End If
                    End If
                    Dim dtInsSc As DataTable

                    dtInsSc = New DataTable

                    ' The insurance-scheme row, found through the patient's insurance serial for
                    ' this scheme, overrides the tariff's co-payment percent and basis. It also
                    ' supplies the discount authority and category codes with their descriptions.
                    dtInsSc = objDat.InsuranceScheme(InPatCode, objDat.getInPatientInsurNo(InPatCode, ScCode))
                    If dtInsSc.Rows.Count > 0 Then

                        If Not IsDBNull(dtInsSc.Rows(0).Item("CoPayPrsnt")) Then
                            CoPayPersent = Convert.ToDouble(dtInsSc.Rows(0).Item("CoPayPrsnt"))
                        End If

                        If Not IsDBNull(dtInsSc.Rows(0).Item("CoPayBasedOn")) Then
                            CoPayBasedOn = dtInsSc.Rows(0).Item("CoPayBasedOn")
                        End If
                        If DiscountPersent > 0 Then
                            DiscountAmount = (FstVisitRate * DiscountPersent) * 0.01

                        End If

                        If Not IsDBNull(dtInsSc.Rows(0).Item("SCC_IPVSDACODE")) Then
                            daCode = dtInsSc.Rows(0).Item("SCC_IPVSDACODE").ToString
                        End If

                        If Not IsDBNull(dtInsSc.Rows(0).Item("DAC_DESC")) Then
                            disAth = dtInsSc.Rows(0).Item("DAC_DESC").ToString
                        End If
                        If Not IsDBNull(dtInsSc.Rows(0).Item("SCC_IPVSDCCODE")) Then
                            dcCode = dtInsSc.Rows(0).Item("SCC_IPVSDCCODE").ToString

                        End If
                        If Not IsDBNull(dtInsSc.Rows(0).Item("DCC_DESC")) Then
                            disCat = dtInsSc.Rows(0).Item("DCC_DESC").ToString

                        End If

                    End If
                    ' Basis "N" charges co-payment on the net amount and "G" on the gross fee.
                    ' Example: fee 1000, discount 100, 20 percent gives 900 × 0.2 = 180 under "N"
                    ' and 1000 × 0.2 = 200 under "G". Any other basis, or a non-positive amount,
                    ' gives 0.
                    If CoPayPersent > 0 And CoPayBasedOn = "N" And FstVisitRate - DiscountAmount > 0 Then
                        CoPayAmount = ((FstVisitRate - DiscountAmount) * (CoPayPersent / 100))

                    ElseIf CoPayPersent > 0 And CoPayBasedOn = "G" And FstVisitRate > 0 Then
                        CoPayAmount = (FstVisitRate * (CoPayPersent / 100))

                    Else
                        CoPayAmount = 0
                    End If

                End If
                ' Runs for first visits and also for repeat visits whose second-visit fee came out
                ' zero or missing. Either way the scheme's first-visit fee, discount and
                ' co-payment replace the earlier values.
                If VisitCount < 1 Or FstVisitRate <= 0 Then
                    objTariff.Dispose()
                    objTariff = objData.DocVisitChargeByScheme(DoCode, ScCode, VsCode)
                    If objTariff.Rows.Count > 0 Then
                        If Not IsDBNull(objTariff.Rows(0).Item("FstVisitFee")) Then
                            FstVisitRate = CDbl(objTariff.Rows(0).Item("FstVisitFee"))
                        Else
                            FstVisitRate = 0
                        End If
                        If Not IsDBNull(objTariff.Rows(0).Item("FstDiscountPercent")) Then
                            DiscountPersent = CDbl(objTariff.Rows(0).Item("FstDiscountPercent"))
                        Else
                            DiscountPersent = 0
                        End If
                        If DiscountPersent > 0 Then
                            DiscountAmount = (FstVisitRate * DiscountPersent) * 0.01
                        Else
                            DiscountAmount = 0
                        End If
                        If Not IsDBNull(objTariff.Rows(0).Item("FstCopayPercent")) Then
                            CoPayPersent = Convert.ToDouble(objTariff.Rows(0).Item("FstCopayPercent"))
                        End If

                        ' The basis is reset to "N" here, so it stays "N" unless the insurance row
                        ' below supplies one.
                        CoPayBasedOn = "N"

                        scheme = objTariff.Rows(0).Item("SchemeVisitFee")

                    End If
                    objTariff.Dispose()
                    ' Same insurance lookup and override as in the repeat-visit branch, followed
                    ' by the same co-payment formula applied to the first-visit values.
                    objTariff = objDat.InsuranceScheme(InPatCode, objDat.getInPatientInsurNo(InPatCode, ScCode))
                    If objTariff.Rows.Count > 0 Then

                        If Not IsDBNull(objTariff.Rows(0).Item("CoPayPrsnt")) Then
                            CoPayPersent = Convert.ToDouble(objTariff.Rows(0).Item("CoPayPrsnt"))
                        End If

                        If Not IsDBNull(objTariff.Rows(0).Item("CoPayBasedOn")) Then
                            CoPayBasedOn = objTariff.Rows(0).Item("CoPayBasedOn")
                        End If
                        If Not IsDBNull(objTariff.Rows(0).Item("SCC_IPVSDACODE")) Then
                            daCode = objTariff.Rows(0).Item("SCC_IPVSDACODE").ToString
                        End If

                        If Not IsDBNull(objTariff.Rows(0).Item("DAC_DESC")) Then
                            disAth = objTariff.Rows(0).Item("DAC_DESC").ToString
                        End If
                        If Not IsDBNull(objTariff.Rows(0).Item("SCC_IPVSDCCODE")) Then
                            dcCode = objTariff.Rows(0).Item("SCC_IPVSDCCODE").ToString

                        End If
                        If Not IsDBNull(objTariff.Rows(0).Item("DCC_DESC")) Then
                            disCat = objTariff.Rows(0).Item("DCC_DESC").ToString

                        End If
                    End If
                    If CoPayPersent > 0 And CoPayBasedOn = "N" And FstVisitRate - DiscountAmount > 0 Then
                        CoPayAmount = ((FstVisitRate - DiscountAmount) * (CoPayPersent / 100))

                    ElseIf CoPayPersent > 0 And CoPayBasedOn = "G" And FstVisitRate > 0 Then
                        CoPayAmount = (FstVisitRate * (CoPayPersent / 100))
                    Else
                        CoPayAmount = 0

                    End If

                End If
                ' A repeat visit that still has no scheme fee falls back to the doctor's own
                ' tariff: second-visit rate first, then first-visit rate. The discount and
                ' co-payment amounts were computed on a zero rate and so are 0, while the
                ' percentages found earlier stay in the output.
                If VisitCount > 0 And FstVisitRate <= 0 Then
                    objTariff = objData.DocVisitCharge(DoCode, VsCode)
                    If objTariff.Rows.Count > 0 Then
                        If Not IsDBNull(objTariff.Rows(0).Item("SecVisitRate")) Then

                            FstVisitRate = Convert.ToDouble(objTariff.Rows(0).Item("SecVisitRate"))
                        ElseIf Not IsDBNull(objTariff.Rows(0).Item("FstVisitRate")) Then
                            FstVisitRate = Convert.ToDouble(objTariff.Rows(0).Item("FstVisitRate"))

                        Else
                            FstVisitRate = 0
                        End If

                    End If
                End If
                ' Last resort for a first visit with no fee from the scheme: the rate from
                ' FindVisitRateSp, where an empty result means 0.
                If VisitCount < 1 And FstVisitRate <= 0 Then
                    strSchFlagSP = objData.FindVisitRateSp(VsCode, DoCode)

                    If strSchFlagSP <> "" Then
                        FstVisitRate = Convert.ToDouble(strSchFlagSP)
                    Else
                        FstVisitRate = 0
                    End If

                End If

            End If
            ' Columns added by name only have the String type, so every value in the result row is
            ' text and callers must parse the numbers.
            Dim Tariffdt As New DataTable
            Tariffdt.Columns.Add("VisitCharge")
            Tariffdt.Columns.Add("DiscountPersent")
            Tariffdt.Columns.Add("DiscountAmount")
            Tariffdt.Columns.Add("CoPayPersent")
            Tariffdt.Columns.Add("CoPayAmount")
            Tariffdt.Columns.Add("CoPayBasedOn")
            Tariffdt.Columns.Add("DaCode")
            Tariffdt.Columns.Add("DisAuthorty")
            Tariffdt.Columns.Add("DcCode")
            Tariffdt.Columns.Add("DisCategory")
            Tariffdt.Columns.Add("SchemeVisitFee")
            Dim TariffRow As DataRow
            TariffRow = Tariffdt.NewRow()
            ' Math.Round without a midpoint mode rounds halves to the even digit, and ToString
            ' formats with the current culture.
            TariffRow.Item("VisitCharge") = System.Math.Round(FstVisitRate, 2).ToString
            TariffRow.Item("DiscountPersent") = System.Math.Round(DiscountPersent, 2).ToString
            TariffRow.Item("DiscountAmount") = System.Math.Round(DiscountAmount, 2).ToString
            TariffRow.Item("CoPayPersent") = System.Math.Round(CoPayPersent, 2).ToString
            TariffRow.Item("CoPayAmount") = System.Math.Round(CoPayAmount, 2).ToString
            TariffRow.Item("CoPayBasedOn") = CoPayBasedOn
            TariffRow.Item("DaCode") = daCode
            TariffRow.Item("DisAuthorty") = disAth
            TariffRow.Item("DcCode") = dcCode
            TariffRow.Item("DisCategory") = disCat
            TariffRow.Item("SchemeVisitFee") = scheme
            Tariffdt.Rows.Add(TariffRow)

            Return Tariffdt
        Catch ex As Exception
            Dim appSet As New AppSettings
            appSet.SaveTextToFile("InPatientVisitBLL DocVisitCharge:" + ex.Message, Nothing, "", "")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' DocVisitCharge relies on this count; a result of 0 is what selects first-visit pricing
    ''' there.
    ''' </summary>
    Public Function PatientVisitedCount(ByVal InPatientCode As String, ByVal DocCode As String) As Integer
        Dim objData As New InPatientVisitDAL

        Return objData.PatientVisitedCount(InPatientCode, DocCode)
    End Function

    Public Function GetPatientVisitList(ByVal InPatientCode As String) As DataTable
        Dim objData As New InPatientVisitDAL

        ' Only the patient code varies here; the DAL's other two arguments are fixed to
        ' DateTime.MinValue and an empty string.
        Return objData.GetPatientVisitList(InPatientCode, DateTime.MinValue, "")
    End Function

    ''' <summary>
    ''' Returns whatever DTO the DAL builds from the one passed in; any mutation of the argument is
    ''' up to the DAL.
    ''' </summary>
    Public Function getVisitDetails(ByVal _inPatientVisitDto As InPatientVisitDto) As InPatientVisitDto
        Dim obj As New InPatientVisitDAL
        Return obj.getVisitDetails(_inPatientVisitDto)
    End Function

    ''' <summary>
    ''' Any exception is logged and Nothing is returned in place of a table.
    ''' </summary>
    Public Function ActFeeDetails(ByVal PatientNo As String, ByVal VisitSlNo As String) As DataTable
        Dim appSet As New AppSettings
        Try
            Dim obj As New InPatientVisitDAL
            Return obj.ActFeeDetails(PatientNo, VisitSlNo)
        Catch ex As Exception
            appSet.SaveTextToFile("InPatientVisitBLL ActFeeDetails:" + ex.Message, Nothing, "", "")
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Any exception is logged and Nothing is returned, which is distinct from an empty string.
    ''' </summary>
    Public Function GetConType(ByVal patientNo As String, ByVal docode As String, ByVal contype As String) As String
        Dim appSet As New AppSettings
        Try
            Dim obj As New InPatientVisitDAL
            Return obj.GetConType(patientNo, docode, contype)
        Catch ex As Exception
            appSet.SaveTextToFile("InPatientVisitBLL GetConType:" + ex.Message, Nothing, "", "")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Plain pass-through with no error handling, so DAL exceptions reach the caller.
    ''' </summary>
    Public Function GetTaxDetailsForDoctor(ByVal _DoCode As String, ByVal _VsCode As String) As DataTable
        Dim obj As New InPatientVisitDAL
        Return obj.GetTaxDetailsForDoctor(_DoCode, _VsCode)
    End Function

    ''' <summary>
    ''' Get the inpatient visit entry summary
    ''' </summary>
    Public Function GetDailyVisitEntrySummary(ByVal ipNo As String, ByVal mhCode As String) As DataTable
        Dim _inpatVisitDal As New InPatientVisitDAL
        ' Assigning to the function name sets its return value; no statement follows, so the DAL's
        ' table is returned unchanged.
        GetDailyVisitEntrySummary = _inpatVisitDal.GetDailyVisitEntrySummary(ipNo, mhCode)
    End Function
#End Region
End Class
